Imports System.IO.Packaging
Imports System.IO
Imports System.Xml

Module mainModule
    ''' <summary>
    ''' Root output folder. Images are saved in its img subfolder, and each page is written as
    ''' pageN.html directly inside it.
    ''' </summary>
    Private Const ROOT_CPATH As String = "./CDATA"
    ''' <summary>
    ''' Built in ManageWordDoc. Every XPath query in the paragraph, run, sdt and table handlers
    ''' depends on its w, r and a prefixes, so it must exist before any of those handlers run.
    ''' </summary>
    Private nsmgr As XmlNamespaceManager
    Private pack As Package
    Private pdoc As PackagePart
    Private word_doc As Stream
    ''' <summary>
    ''' Maps image relationship Ids to paths relative to ROOT_CPATH, such as "/img/image1.png". Main
    ''' fills it before the body is walked.
    ''' </summary>
    Private rs As Hashtable
	''' <summary>
	''' Maps hyperlink relationship Ids to their target URIs, as text.
	''' </summary>
	Private rs_hyp As Hashtable
    ''' <summary>
    ''' Current page number. It starts at 1, grows by one at each page break, and forms part of the
    ''' page file name.
    ''' </summary>
    Private pgct As Integer
    Private pf As FileStream
    Private psw As StreamWriter

	''' <summary>
	''' Collects the rendered run groups of the paragraph being processed. It is reset at the start
	''' of each paragraph.
	''' </summary>
	Private p_buffer As String = ""
    ''' <summary>
    ''' Holds the text of consecutive runs that share one style. It is flushed into p_buffer when
    ''' the style changes or the paragraph ends.
    ''' </summary>
    Private r_buffer As String = ""
    ''' <summary>
    ''' Style of the runs in r_buffer. It is kept across paragraphs, so the first run of a paragraph
    ''' is compared with the last run of the previous one.
    ''' </summary>
    Private old_rStyle As StyleClass
    Private rStyle As StyleClass

    ''' <summary>
    ''' Style names mapped to their start and end tags. Tables also look up their tblStyle name
    ''' here.
    ''' </summary>
    Private ht_Style As Hashtable
    ''' <summary>
    ''' Modifier keys mapped to their tags. Keys are the part before any colon, so "h:yellow" is
    ''' looked up as "h".
    ''' </summary>
    Private ht_Mod As Hashtable
    ''' <summary>
    ''' Style names already reported as missing, so each one is printed to the console only once.
    ''' </summary>
    Private ht_missingStyles As Hashtable
    Private Class StyleClass
        Public StyleName As String
        Private p_modifiers As Hashtable

        Public Sub New()
            p_modifiers = New Hashtable
        End Sub

        Public Sub AddModifier(ByVal modifier As String)
            ' Duplicates are ignored: adding "b" twice leaves a single entry.
            If (p_modifiers.Item(modifier) Is Nothing) Then
                p_modifiers.Add(modifier, modifier)
            End If
        End Sub

        Public ReadOnly Property Modifiers()
            Get
                Return p_modifiers.Values
            End Get
        End Property

        ''' <summary>
        ''' Appends the modifiers to the name in the Hashtable's enumeration order. For example,
        ''' "Strong" with b and i gives something like "Strong|bi". ManageRun compares these keys to
        ''' detect a style change.
        ''' </summary>
        Public Function ToString() As String
            Dim str As String = ""
            For Each item As String In p_modifiers.Values
                str += item
            Next
            Return StyleName & "|" & str
        End Function
    End Class

    Private Class ConvertionClass
        Public Name As String
        Public StartTag As String
        Public EndTag As String
    End Class

	Sub Main(ByVal args As String())
		If args.Length < 2 Then
			Console.WriteLine("usage: CustomDocxReader <docx file> <conversion xml file>")
		Else
			Dim filename As String = args(0)
			Dim cfgname As String = args(1)
			rs = New Hashtable
			rs_hyp = New Hashtable
			ht_Style = New Hashtable
			ht_Mod = New Hashtable
			ht_missingStyles = New Hashtable
			' Both folders are created only when the img folder is missing.
			If Not Directory.Exists(ROOT_CPATH + "/img") Then
				Directory.CreateDirectory(ROOT_CPATH)
				Directory.CreateDirectory(ROOT_CPATH + "/img")
			End If
			pgct = 1
			Dim cm As conversion_map
			Try
				' A missing configuration file ends the program with a message; any other
				' exception is rethrown.
				cm = conversion_helper.Deserialize(cfgname)
			Catch fnf As FileNotFoundException
				Console.WriteLine(cfgname + " not found.")
				Exit Sub
            Catch ex As Exception
                Throw ex
            End Try
            Dim i As conversion_tag
            For Each i In cm.styles
                ' Square brackets in the configuration stand for angle brackets, so "[b]" becomes
                ' "<b>". A duplicate name makes Add throw.
                ht_Style.Add(i.name, New ConvertionClass() With _
                    {.StartTag = i.start_ctag.Replace("[", "<").Replace("]", ">"), _
                     .EndTag = i.end_ctag.Replace("[", "<").Replace("]", ">")})
            Next
            For Each i In cm.modifiers
                ht_Mod.Add(i.name, New ConvertionClass() With _
                    {.StartTag = i.start_ctag.Replace("[", "<").Replace("]", ">"), _
                     .EndTag = i.end_ctag.Replace("[", "<").Replace("]", ">")})
            Next
            ' The package is opened read-only. Without /word/document.xml nothing is extracted or
            ' written.
            pack = Package.Open(filename, FileMode.Open, FileAccess.Read)
            If (pack.PartExists(New Uri("/word/document.xml", UriKind.Relative))) Then
                pdoc = pack.GetPart(New Uri("/word/document.xml", UriKind.Relative))
                Dim r = From rf In pdoc.GetRelationships Where rf.RelationshipType = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/image"
                Dim part As Object, resourcename As String
                For Each part In r
                    ' Image targets are relative to the word folder. So "media/image1.png" is read
                    ' from "/word/media/image1.png" and saved as ROOT_CPATH + "/img/image1.png".
                    Dim p As PackagePart = pack.GetPart(New Uri("/word/" & part.TargetUri.OriginalString, UriKind.Relative))
                    resourcename = part.TargetUri.OriginalString.Replace("media/", "/img/")
                    Using fs As New FileStream(ROOT_CPATH + resourcename, FileMode.Create, FileAccess.Write), ps As Stream = p.GetStream()
                        Dim bw As New BinaryWriter(fs)
                        bw.Write(New BinaryReader(ps).ReadBytes(ps.Length))
                        bw.Close()
                    End Using
                    rs.Add(part.Id, resourcename)
                Next

                Dim r_hyp = From rf In pdoc.GetRelationships Where rf.RelationshipType = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/hyperlink"
                For Each part In r_hyp
                    rs_hyp.Add(part.Id, part.TargetUri.ToString())
                Next

                ' The document stream is handed over through a module field, which ManageWordDoc
                ' loads.
                word_doc = pdoc.GetStream()
                ManageWordDoc()
            End If
        End If
    End Sub

    Sub ManageWordDoc()
        ' Page 1 is opened before the body is read. Page breaks close and reopen pages, and the
        ' last page is closed after the loop.
        CreateNewPage()

        Dim xmlDoc As New XmlDocument
        xmlDoc.Load(word_doc)

        nsmgr = New XmlNamespaceManager(xmlDoc.NameTable)
        nsmgr.AddNamespace("w", "http://schemas.openxmlformats.org/wordprocessingml/2006/main")
        nsmgr.AddNamespace("r", "http://schemas.openxmlformats.org/officeDocument/2006/relationships")
        nsmgr.AddNamespace("a", "http://schemas.openxmlformats.org/drawingml/2006/main")

        Dim body As XmlElement = xmlDoc.SelectSingleNode("//w:body", nsmgr)
        ' Only direct children of the body are dispatched. Any other element is only reported on
        ' the console.
        For Each elem As XmlElement In body.ChildNodes
            If (elem.Name = "w:p") Then
                ' paraghaph
                ManageParagraph(elem)
            ElseIf (elem.Name = "w:sdt") Then
                ' table of contents (sdt - Structured document tag)
                ManageSdt(elem)
			ElseIf (elem.Name = "w:tbl") Then
                ManageTable(elem)
            ElseIf (elem.Name = "w:bookmarkStart") Then
				' bookmark
				Dim bookmarkName As String = elem.Attributes("w:name").Value
				WriteToPage("<a name='" & System.Web.HttpUtility.HtmlEncode(bookmarkName) & "'>")
                WriteToPage("</a>")
            Else
                Console.WriteLine("unknown document body element: " & elem.Name)
            End If
        Next
        ClosePage()
    End Sub

    ''' <summary>
    ''' Renders one paragraph. Runs pass through ManageRun into r_buffer and p_buffer, hyperlinks
    ''' wrap their runs in an anchor, and the result is wrapped in the paragraph style's tags and
    ''' written to the current page.
    ''' </summary>
    Private Sub ManageParagraph(ByVal p As XmlElement)
        Dim curStyle As New StyleClass
        p_buffer = ""
        r_buffer = ""

        ' page break
		Dim pb As XmlAttribute = p.SelectSingleNode("./w:r/w:br/@w:type", nsmgr)
		if (pb IsNot Nothing AndAlso pb.Value = "page") then
			Console.WriteLine("Page break.")
			ClosePage()
			pgct += 1
			CreateNewPage()
		End If

		' paragraph style
		Dim attw As XmlAttribute = p.SelectSingleNode(".//w:pPr/w:pStyle/@w:val", nsmgr)
		If (attw IsNot Nothing) Then
			curStyle.StyleName = attw.Value
		Else
			curStyle.StyleName = ""
		End If
		' The list level is appended to the name, so "ListParagraph" at level 1 becomes
		' "ListParagraph_l1". The conversion file must use that exact name.
		attw = p.SelectSingleNode(".//w:pPr/w:numPr/w:ilvl/@w:val", nsmgr)
		If (attw IsNot Nothing) Then
			curStyle.StyleName += "_l" + attw.Value
		End If

		' Only these direct children are visited, in document order.
		Dim list As XmlNodeList = p.SelectNodes("./w:r|./w:hyperlink|./w:bookmarkStart", nsmgr)
		For Each elem As XmlElement In list
			If (elem.Name = "w:r") Then
				ManageRun(elem)
			ElseIf (elem.Name = "w:hyperlink") Then

				Dim href As String = String.Empty
				Dim attw_hpl As XmlAttribute = elem.Attributes("r:id")
				If (attw_hpl IsNot Nothing) Then
					href = rs_hyp.Item(attw_hpl.Value)
				End If

				' When both r:id and w:anchor are present, the internal anchor wins.
				attw_hpl = elem.Attributes("w:anchor")
				If (attw_hpl IsNot Nothing) Then
					href = "#" & attw_hpl.Value
				End If

				' The opening tag goes into r_buffer. If the first linked run has a different
				' style, this tag is flushed together with the preceding run group.
				r_buffer += "<a href='" & System.Web.HttpUtility.HtmlEncode(href) & "'>"

				Dim lrun As XmlNodeList = elem.SelectNodes("./w:r", nsmgr)
				For Each eh As XmlElement In lrun
					ManageRun(eh)
				Next

                r_buffer += "</a>"
			ElseIf (elem.Name = "w:bookmarkStart") Then
				Dim bookmarkName As String = elem.Attributes("w:name").Value
				' The bookmark is written straight to the page, so it appears before this
				' paragraph's text, which is written only at the end.
				WriteToPage("<a name='" & System.Web.HttpUtility.HtmlEncode(bookmarkName) & "'></a>")
            End If
        Next
        ' Flushes the last run group with its style before the paragraph itself is wrapped.
        p_buffer += WriteRunWithStyle(r_buffer, old_rStyle)
        WriteParagraphWithStyle(p_buffer, curStyle)
    End Sub

	Private Sub ManageRun(ByVal run As XmlElement)
		rStyle = New StyleClass
		' Only for the very first run processed, which then counts as having no style change.
		If (old_rStyle Is Nothing) Then
			old_rStyle = rStyle
		End If

		' run style
		Dim attw As XmlAttribute = run.SelectSingleNode(".//w:rStyle/@w:val", nsmgr)
		If (attw IsNot Nothing) Then
			rStyle.StyleName = attw.Value
		Else
			rStyle.StyleName = ""
		End If

		' run modifier
		Dim node As XmlElement = run.SelectSingleNode(".//w:rPr/w:b", nsmgr)
		If (node IsNot Nothing) Then
			rStyle.AddModifier("b")
		End If
		node = run.SelectSingleNode(".//w:rPr/w:i", nsmgr)
		If (node IsNot Nothing) Then
			rStyle.AddModifier("i")
		End If
		node = run.SelectSingleNode(".//w:rPr/w:u", nsmgr)
		If (node IsNot Nothing) Then
			rStyle.AddModifier("u")
		End If
		attw = run.SelectSingleNode(".//w:rPr/w:highlight/@w:val", nsmgr)
		If (attw IsNot Nothing) Then
			rStyle.AddModifier("h:" & attw.Value)
		End If
		node = run.SelectSingleNode(".//w:rPr/w:color", nsmgr)
		If (node IsNot Nothing) Then
			attw = run.SelectSingleNode(".//w:rPr/w:color/@w:val", nsmgr)
			rStyle.AddModifier("c:" & attw.Value)
		End If

		' se c'è stato un cambiamento di stile,
		' rendo il precedente e lo aggiungo al paragrafo
		If (old_rStyle.ToString() <> rStyle.ToString()) Then
			p_buffer += WriteRunWithStyle(r_buffer, old_rStyle)
			r_buffer = ""
			old_rStyle = rStyle
		End If

		' la sequenza <w:t><w:br/><w:t> equivale ad un'andata a capo e non uno space.
		Dim list As XmlNodeList = run.SelectNodes("./w:t|./w:drawing|./w:br|./w:tab", nsmgr)
		For Each item As XmlElement In list
			If item.Name = "w:t" Then
                r_buffer += System.Web.HttpUtility.HtmlEncode(item.InnerText)
            ElseIf item.Name = "w:drawing" Then
                Dim att = item.SelectSingleNode(".//a:blip/@r:embed", nsmgr)
                If Not att Is Nothing Then
                    ' The run's embed Id selects the image path that Main stored.
                    Dim resource As String = rs(att.Value)
                    ' The "." prefix turns "/img/image1.png" into "./img/image1.png", which is
                    ' relative to the page files in ROOT_CPATH.
                    Dim linkres As String = "<img src=""." & System.Web.HttpUtility.HtmlEncode(resource) & """>"
                    r_buffer += linkres
                End If
			ElseIf item.Name = "w:br" AndAlso item.GetAttribute("w:type") <> "page" Then
				r_buffer += "<br>"
			ElseIf item.Name = "w:tab" Then
				' 4 spazi
				r_buffer += Strings.Space(4)
			End If
		Next
	End Sub

	Private Sub ManageSdt(ByVal sdt As XmlElement)
		' only table of contents is managed.
		' otherwise the content is ignored.
		Dim attw As XmlAttribute = sdt.SelectSingleNode(".//w:docPartGallery/@w:val", nsmgr)
		If (attw IsNot Nothing AndAlso attw.Value = "Table of Contents") Then
			' Every child of the content is handled as a paragraph.
			Dim l As XmlNodeList = sdt.SelectNodes(".//w:sdtContent/*", nsmgr)
			For Each n As XmlNode In l
				ManageParagraph(n)
			Next
		End If
	End Sub

	''' <summary>
	''' Writes table markup straight to the page. Cell paragraphs go through ManageParagraph, and
	''' nested tables recurse.
	''' </summary>
	Private Sub ManageTable(ByVal tbl As XmlElement)
		Dim ts As String = String.Empty
		Dim thm As ConvertionClass
		Dim attw As XmlAttribute
		Dim nd As XmlElement
		Dim vbg As String
		Dim th As String

		' table style
		nd = tbl.SelectSingleNode("./w:tblPr/w:tblStyle", nsmgr)
		If (nd IsNot Nothing) Then
			ts = nd.Attributes("w:val").Value
		End If
        ' table's grid
        nd = tbl.SelectSingleNode(".//w:tblGrid", nsmgr)

		' table start
		thm = ht_Style.Item(ts)
		' Tables with no style, or a style missing from ht_Style, get a plain bordered table.
		If (thm IsNot Nothing) Then
			WriteToPage(thm.StartTag)
		Else
			WriteToPage("<table border=1>")
		End If
		' table's rows (rows, cells and paragraphs of this table, not of a table nested in it)
		Dim lvl As String = "[count(ancestor::w:tbl)=" & tbl.SelectNodes("ancestor-or-self::w:tbl", nsmgr).Count & "]"
		Dim trows As XmlNodeList = tbl.SelectNodes(".//w:tr" & lvl, nsmgr)
		For Each trow As XmlElement In trows
			Dim hfr As Boolean = False

			' A row flagged as first row gets its own thead, and its cells become th.
			attw = trow.SelectSingleNode("./w:trPr/w:cnfStyle/@w:firstRow", nsmgr)
            If attw IsNot Nothing AndAlso attw.Value = "1" Then
                hfr = True
                WriteToPage("<thead>")
            End If
			WriteToPage("<tr>")

			Dim tcels As XmlNodeList = trow.SelectNodes(".//w:tc" & lvl, nsmgr)
			For Each tcel As XmlElement In tcels
				vbg = String.Empty
				nd = tcel.SelectSingleNode("./w:tcPr/w:shd", nsmgr)
				If (nd IsNot Nothing) Then
					' The fill value becomes a CSS colour, so "D9D9D9" yields background:#D9D9D9.
					vbg = nd.Attributes("w:fill").Value
				End If

				If hfr Then
					th = "th"
				Else
					th = "td"
				End If

				If vbg <> String.Empty Then
					WriteToPage("<" + th + " style='background:#" + System.Web.HttpUtility.HtmlEncode(vbg) + ";'>")
				Else
					WriteToPage("<" + th + ">")
				End If

				' table cell's content (paraghaph or nested table)
				Dim nels As XmlNodeList = tcel.SelectNodes(".//w:p" & lvl & "|.//w:tbl" & lvl, nsmgr)
				For Each el As XmlElement In nels
					If (el.Name = "w:tbl") Then
						ManageTable(el)
					Else
						ManageParagraph(el)
					End If
				Next

				WriteToPage("</" + th + ">")
			Next

			WriteToPage("</tr>")
			If hfr Then
				WriteToPage("</thead>")
			End If
		Next

		' table end
		WriteToPage(If(thm IsNot Nothing, thm.EndTag, "</table>"))
	End Sub

	''' <summary>
	''' Returns the markup rather than writing it. An empty buffer yields "", so no empty tags are
	''' produced, and an unknown style adds no wrapper tags.
	''' </summary>
	Private Function WriteRunWithStyle(ByVal buffer As String, ByVal style As StyleClass) As String
		If buffer = "" Then Return ""

		Dim cv As ConvertionClass
		Dim cv_m As ConvertionClass

		cv = ht_Style.Item(style.StyleName)
		If (cv Is Nothing) Then
			If (style.StyleName <> String.Empty AndAlso _
			  ht_missingStyles.Item(style.StyleName) Is Nothing) Then
				Console.WriteLine("Style not found: " + style.StyleName)
				ht_missingStyles.Add(style.StyleName, style)
			End If
			cv = New ConvertionClass With {.StartTag = "", .EndTag = ""}
		End If

		Dim ct_stack As New Stack()
		Dim str As String = cv.StartTag
		For Each m In style.Modifiers
			Dim modifierValue As String = String.Empty
			' "c:FF0000" splits into key "c" and value "FF0000", and the value is put into {0} of
			' that modifier's start tag. Modifiers without a value get an empty string.
			Dim res = m.split(":")
			m = res(0)
			If (res.Length > 1) Then
				modifierValue = System.Web.HttpUtility.HtmlEncode(res(1))
			End If
			cv_m = ht_Mod.Item(m)
			If (cv_m IsNot Nothing) Then
				ct_stack.Push(cv_m)
				str += String.Format(cv_m.StartTag, modifierValue)
			End If
		Next
		str += buffer
		' Tags close in reverse order: if b opened before i, the output is "<b><i>text</i></b>".
		While ct_stack.Count > 0 AndAlso Not ct_stack.Peek() Is Nothing
            cv_m = ct_stack.Pop()
            str += cv_m.EndTag
		End While
		str += cv.EndTag
		Return str
	End Function
	
	''' <summary>
	''' Same wrapping as WriteRunWithStyle, but it falls back to &lt;p&gt; tags and writes to the
	''' page. ManageParagraph adds no modifiers, so only the style's own tags apply to paragraphs.
	''' </summary>
	Private Sub WriteParagraphWithStyle(ByVal buffer As String, ByVal style As StyleClass)
        ' cerco e scrivo in page lo stile
		Dim cv As ConvertionClass
		Dim cv_m As ConvertionClass

		cv = ht_Style.Item(style.StyleName)
		If (cv Is Nothing) Then
			If (style.StyleName <> String.Empty AndAlso _
			  ht_missingStyles.Item(style.StyleName) Is Nothing) Then
				Console.WriteLine("Style not found: " + style.StyleName)
				ht_missingStyles.Add(style.StyleName, style)
			End If
            cv = New ConvertionClass With {.StartTag = "<p>", .EndTag = "</p>"}
        End If

		Dim ct_stack As New Stack()
		Dim str As String = cv.StartTag
		For Each m In style.Modifiers
			Dim modifierValue As String = String.Empty
			Dim res = m.split(":")
			m = res(0)
			If (res.Length > 1) Then
				modifierValue = System.Web.HttpUtility.HtmlEncode(res(1))
			End If
			cv_m = ht_Mod.Item(m)
			If (cv_m IsNot Nothing) Then
				ct_stack.Push(cv_m)
				str += String.Format(cv_m.StartTag, modifierValue)
			End If
		Next
		str += buffer
		While ct_stack.Count > 0 AndAlso Not ct_stack.Peek() Is Nothing
            cv_m = ct_stack.Pop()
            str += cv_m.EndTag
		End While
		str += cv.EndTag
		WriteToPage(str)
	End Sub

    Private Sub CreateNewPage()
        ' For example, pgct 2 gives "./CDATA/page2.html". FileMode.Create overwrites a page left
        ' by an earlier run.
        pf = New FileStream(ROOT_CPATH & "/page" & pgct & ".html", FileMode.Create, FileAccess.Write)
        psw = New StreamWriter(pf, System.Text.Encoding.UTF8)
    End Sub
    Private Sub WriteToPage(ByVal buffer As String)
        psw.Write(buffer)
        ' Flushing after each write keeps the file current even if a later step throws.
        psw.Flush()
    End Sub
    Private Sub ClosePage()
        ' Closing the writer also closes the underlying FileStream pf.
        psw.Close()
    End Sub
End Module
