' Each test writes a small .docx and a conversion XML file into a fresh folder, runs the built program there
' as users start it, and reads its console output and CDATA/page1.html.
Public Class ProgramTests
    ''' <summary>
    ''' Relationship-type base URI: without its trailing slash it becomes the r namespace in
    ''' document.xml, and with "hyperlink" or "image" appended it becomes the type of an added
    ''' relationship.
    ''' </summary>
    Private Const RelationshipType As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships/"
    ''' <summary>
    ''' xUnit builds a new class instance per test, so each test gets its own empty folder for
    ''' test.docx, map.xml and the CDATA output.
    ''' </summary>
    Private ReadOnly dir As String = Directory.CreateTempSubdirectory().FullName
    ''' <summary>
    ''' Holds the console output of the latest Convert run, for tests to check after Convert
    ''' returns.
    ''' </summary>
    Private output As String

    Private Function Start(ParamArray args As String()) As String
        ' The working directory is the temp folder, so the relative names passed as arguments and
        ' the CDATA folder the program writes all resolve inside it.
        Dim psi As New ProcessStartInfo("dotnet") With {.WorkingDirectory = dir, .RedirectStandardOutput = True}
        psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "CustomDocxReader.dll"))
        For Each arg In args
            psi.ArgumentList.Add(arg)
        Next
        Using proc = Process.Start(psi)
            ' Reading to the end before WaitForExit keeps a full output pipe from blocking the
            ' child while the test waits on it.
            Dim text = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()
            Return text
        End Using
    End Function

    ''' <summary>
    ''' Builds one element whose children match the public fields of conversion_tag, so
    ''' XmlSerializer can read the saved map.
    ''' </summary>
    Private Shared Function Tag(name As String, startTag As String, endTag As String) As XElement
        Return <conversion_tag><name><%= name %></name><start_ctag><%= startTag %></start_ctag><end_ctag><%= endTag %></end_ctag></conversion_tag>
    End Function

    ' Converts a .docx whose body is given; addParts may add parts and relationships to word/document.xml.
    Private Function Convert(body As String, Optional addParts As Action(Of Package, PackagePart) = Nothing) As String
        ' The package is disposed at End Using, which writes the finished zip to disk before the
        ' program is started.
        Using pack = Package.Open(Path.Combine(dir, "test.docx"), FileMode.Create)
            Dim doc = pack.CreatePart(New Uri("/word/document.xml", UriKind.Relative), "application/xml")
            Using sw As New StreamWriter(doc.GetStream())
                sw.Write("<w:document xmlns:w='http://schemas.openxmlformats.org/wordprocessingml/2006/main' xmlns:r='" &
                         RelationshipType.TrimEnd("/"c) & "' xmlns:a='http://schemas.openxmlformats.org/drawingml/2006/main'><w:body>" &
                         body & "</w:body></w:document>")
            End Using
            ' Runs after the document stream is closed but while the package is still open, so
            ' extra parts and relationships go into the same file.
            If addParts IsNot Nothing Then addParts(pack, doc)
        End Using
        ' Square brackets in the tags come out as angle brackets in the page, and {0} takes the
        ' run's value: highlight yellow gives background:yellow.
        Dim map = <conversion_map>
                      <styles><%= Tag("Title", "[h1]", "[/h1]") %><%= Tag("ListParagraph_l0", "[li]", "[/li]") %>
                          <%= Tag("Strong", "[strong]", "[/strong]") %><%= Tag("TableGrid", "[table class='grid']", "[/table]") %></styles>
                      <modifiers><%= Tag("b", "[b]", "[/b]") %><%= Tag("i", "[i]", "[/i]") %><%= Tag("u", "[u]", "[/u]") %>
                          <%= Tag("h", "[span style='background:{0}']", "[/span]") %><%= Tag("c", "[span style='color:#{0}']", "[/span]") %></modifiers>
                  </conversion_map>
        map.Save(Path.Combine(dir, "map.xml"))
        output = Start("test.docx", "map.xml")
        Return File.ReadAllText(Path.Combine(dir, "CDATA", "page1.html"))
    End Function

    Private Shared Function P(style As String, runs As String) As String
        Return "<w:p><w:pPr><w:pStyle w:val='" & style & "'/></w:pPr>" & runs & "</w:p>"
    End Function

    Private Shared Function R(properties As String, text As String) As String
        Return "<w:r><w:rPr>" & properties & "</w:rPr><w:t>" & text & "</w:t></w:r>"
    End Function

    <Fact>
    Public Sub ReportsUsageAndMissingConversionFile()
        Assert.Contains("usage: CustomDocxReader <docx file> <conversion xml file>", Start("test.docx"))
        Assert.Contains("missing.xml not found.", Start("test.docx", "missing.xml"))
    End Sub

    <Fact>
    Public Sub MapsParagraphStylesAndReportsUnknownOnesOnce()
        ' The ListParagraph paragraph at list level 0 must match the style entry ListParagraph_l0.
        Dim page = Convert(P("Title", R("", "Head")) &
            "<w:p><w:pPr><w:pStyle w:val='ListParagraph'/><w:numPr><w:ilvl w:val='0'/></w:numPr></w:pPr>" & R("", "Item") & "</w:p>" &
            P("Fancy", R("", "One")) & P("Fancy", R("", "Two")))
        Assert.Equal("<h1>Head</h1><li>Item</li><p>One</p><p>Two</p>", page)
        ' Fancy is used twice, yet its unknown-style message must appear on exactly one output
        ' line.
        Assert.Single(output.Split(vbLf), Function(line) line = "Style not found: Fancy")
    End Sub

    <Fact>
    Public Sub WritesRunModifiersCharacterStylesAndEncodedText()
        Dim page = Convert(P("", R("", "a&lt;&amp;b") & R("<w:b/>", "B") & R("<w:b/>", "b") & R("<w:i/>", "I") &
            R("<w:u w:val='single'/>", "U") & R("<w:highlight w:val='yellow'/>", "H") & R("<w:color w:val='FF0000'/>", "C") &
            R("<w:rStyle w:val='Strong'/>", "S") & "<w:r><w:t>x</w:t><w:br/><w:tab/><w:t>y</w:t></w:r>"))
        ' The two adjacent bold runs share one b element, escaped text stays escaped, and a tab
        ' becomes four spaces.
        Assert.Equal("<p>a&lt;&amp;b<b>Bb</b><i>I</i><u>U</u><span style='background:yellow'>H</span>" &
                     "<span style='color:#FF0000'>C</span><strong>S</strong>x<br>    y</p>", page)
    End Sub

    <Fact>
    Public Sub WritesHyperlinksAndBookmarks()
        ' The hyperlink with r:id gets its target from the external relationship added below,
        ' while the one with w:anchor links to a bookmark.
        Dim page = Convert("<w:bookmarkStart w:id='1' w:name='part'/>" &
            P("", "<w:hyperlink r:id='rIdLink'>" & R("", "ext") & "</w:hyperlink><w:bookmarkStart w:id='2' w:name='in'/>" &
                  "<w:hyperlink w:anchor='part'>" & R("", "int") & "</w:hyperlink>"),
            Sub(pack, doc) doc.CreateRelationship(New Uri("http://example.com/x"), TargetMode.External, RelationshipType & "hyperlink", "rIdLink"))
        ' Both bookmarks come out as empty named anchors ahead of the paragraph, including the one
        ' that sits inside it.
        Assert.Equal("<a name='part'></a><a name='in'></a><p><a href='http://example.com/x'>ext</a><a href='#part'>int</a></p>", page)
    End Sub

    <Fact>
    Public Sub CopiesImages()
        ' The test compares the copied image with these bytes exactly.
        Dim bytes As Byte() = {137, 80, 78, 71, 0, 255, 13, 10}
        Dim page = Convert(P("", "<w:r><w:drawing><a:blip r:embed='rIdImg'/></w:drawing></w:r>"),
            Sub(pack, doc)
                pack.CreatePart(New Uri("/word/media/image1.png", UriKind.Relative), "image/png").GetStream().Write(bytes)
                ' The relative target resolves against /word/document.xml to the image part
                ' created just above.
                doc.CreateRelationship(New Uri("media/image1.png", UriKind.Relative), TargetMode.Internal, RelationshipType & "image", "rIdImg")
            End Sub)
        Assert.Equal("<p><img src=""./img/image1.png""></p>", page)
        Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(dir, "CDATA", "img", "image1.png")))
    End Sub

    <Fact>
    Public Sub WritesTablesWithStyleHeaderAndShading()
        Dim page = Convert("<w:tbl><w:tblPr><w:tblStyle w:val='TableGrid'/></w:tblPr>" &
            "<w:tr><w:trPr><w:cnfStyle w:firstRow='1'/></w:trPr><w:tc>" & P("", R("", "H")) & "</w:tc></w:tr>" &
            "<w:tr><w:tc><w:tcPr><w:shd w:fill='FFFF00'/></w:tcPr>" & P("", R("", "A")) & "</w:tc><w:tc>" & P("", R("", "B")) & "</w:tc></w:tr></w:tbl>" &
            "<w:tbl><w:tr><w:tc>" & P("", R("", "C")) & "</w:tc></w:tr></w:tbl>")
        ' The firstRow row becomes a thead with th cells, the fill becomes a background style, and
        ' the table with no style falls back to border=1.
        Assert.Equal("<table class='grid'><thead><tr><th><p>H</p></th></tr></thead>" &
                     "<tr><td style='background:#FFFF00;'><p>A</p></td><td><p>B</p></td></tr></table>" &
                     "<table border=1><tr><td><p>C</p></td></tr></table>", page)
    End Sub

    <Fact>
    Public Sub WritesTableOfContentsAndSkipsOtherContent()
        ' The first sdt is marked as a table of contents and is written out, but the second,
        ' unmarked sdt is left out.
        Dim page = Convert("<w:sdt><w:sdtPr><w:docPartObj><w:docPartGallery w:val='Table of Contents'/></w:docPartObj></w:sdtPr>" &
            "<w:sdtContent>" & P("", R("", "Contents")) & "</w:sdtContent></w:sdt>" &
            "<w:sdt><w:sdtContent>" & P("", R("", "Hidden")) & "</w:sdtContent></w:sdt>" &
            P("", "<w:r><w:br w:type='page'/></w:r>" & R("", "Next")) & "<w:sectPr/>")
        Assert.Equal("<p>Contents</p>", page)
        ' The page break ends page1, so the text after it goes to page2.html.
        Assert.Equal("<p>Next</p>", File.ReadAllText(Path.Combine(dir, "CDATA", "page2.html")))
        Assert.Contains("Page break.", output)
        ' sectPr is not turned into output, only reported by its name.
        Assert.Contains("unknown document body element: w:sectPr", output)
    End Sub
End Class
