' The conversion XML file read by Main: a list of style tags and a list of modifier tags.
Public Class conversion_tag
    Public name As String
    Public start_ctag As String
    Public end_ctag As String
End Class

Public Class conversion_map
    Public styles As List(Of conversion_tag)
    Public modifiers As List(Of conversion_tag)
End Class

Public Module conversion_helper
    Public Function Deserialize(ByVal filename As String) As conversion_map
        Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
            Return New XmlSerializer(GetType(conversion_map)).Deserialize(fs)
        End Using
    End Function
End Module
