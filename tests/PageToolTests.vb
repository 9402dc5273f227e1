Imports System.IO
Imports LanvaVel.HtmlHelp

''' <summary>Header and footer of a saved page, the licence check and the line viewer.</summary>
Public Class PageToolTests
    Private ReadOnly folder As String = NewFolder()

    ''' <summary>
    ''' The text has a header div and a footer div the way a saved page marks them, and the footer
    ''' holds a VML picture inside a conditional comment.
    ''' </summary>
    Private Const HeaderFile As String = "<html><body>" & vbCrLf &
        "<div style='mso-element:header' id=h1>" & vbCrLf & "<p class=MsoHeader>Guide header</p>" & vbCrLf & "</div>" & vbCrLf &
        "<div style='mso-element:footer' id=f1>" & vbCrLf & "<p class=MsoFooter>Page footer<!--[if gte vml 1]><v:shape id=""s1""><v:imagedata src=""image001.png"" o:title=""""/></v:shape><![endif]--></p>" & vbCrLf & "</div>" & vbCrLf &
        "</body></html>"

    <Fact>
    Public Sub GetHeaderFooterReturnsTheHeaderOfASavedPage()
        Dim file As String = Path.Combine(folder, "header.htm")
        System.IO.File.WriteAllText(file, HeaderFile)
        ' True selects the header: only the content inside the div is returned, without its
        ' closing tag and without the footer.
        Dim header As String = HelpWare.GetHeaderFooter(file, True)
        Assert.Contains("<p class=MsoHeader>Guide header</p>", header)
        Assert.DoesNotContain("footer", header)
        Assert.DoesNotContain("</div>", header)
        ' A missing file gives an empty string, not an exception.
        Assert.Equal("", HelpWare.GetHeaderFooter(Path.Combine(folder, "missing.htm"), True))
    End Sub

    <Fact>
    Public Sub TheFooterTurnsAVmlPictureIntoAnImgUnderRelativePathToCss()
        Dim file As String = Path.Combine(folder, "header.htm")
        System.IO.File.WriteAllText(file, HeaderFile)
        Dim footer As String = HelpWare.GetHeaderFooter(file, False)
        ' The VML picture becomes an img whose src is the image name prefixed with
        ' "RelativePathToCss/", and the conditional comment is removed.
        Assert.Contains("<p class=MsoFooter>Page footer<img src=""RelativePathToCss/image001.png""></p>", footer)
        Assert.DoesNotContain("<!--", footer)
    End Sub

    <Fact>
    Public Sub AFooterWithAPageFieldIsKeptAsItIs()
        Dim file As String = Path.Combine(folder, "footer.htm")
        Dim field As String = "<p class=MsoFooter>Page <!--[if supportFields]><span style='mso-element:field-begin'></span> PAGE <![endif]-->1<!--[if supportFields]><span style='mso-element:field-end'></span><![endif]--></p>"
        ' The built file puts a second footer, f2, holding a page field, before f1, and removes
        ' the header text.
        System.IO.File.WriteAllText(file, HeaderFile.Replace("<p class=MsoHeader>Guide header</p>", "").Replace("id=f1>", "id=f2>" & vbCrLf & field & vbCrLf & "</div>" & vbCrLf & "<div style='mso-element:footer' id=f1>"))
        Dim footer As String = HelpWare.GetHeaderFooter(file, False)
        ' The field footer is returned verbatim, and the picture in f1 is still converted, so both
        ' footers end up in the result.
        Assert.Contains(field, footer)
        Assert.Contains("Page footer<img src=""RelativePathToCss/image001.png"">", footer)
    End Sub

    <Fact>
    Public Sub TheLicenceCheckRefusesAndGivesTheDemoText()
        Dim license As New License()
        ' A new License is invalid and carries the demo text.
        Assert.False(license.IsLicenseValid())
        Assert.Equal(Strings.DemoLicense, license.licenseInfo)
        ' Setting the key up with a generator leaves no error text.
        license.SetupKey(New RegLicense.LicenseGenerator())
        Assert.Equal("", license.errors)
    End Sub

    Private Function NewViewer(ByVal ParamArray pages As String()) As LineFromFile
        Dim list As New ArrayList
        For i As Integer = 0 To pages.Length - 1
            ' Each page is written as p0.htm, p1.htm and so on, and is listed by url in the same
            ' order.
            System.IO.File.WriteAllText(Path.Combine(folder, "p" & i & ".htm"), pages(i))
            list.Add(New With {.url = "p" & i & ".htm"})
        Next
        ' The viewer reads the pages relative to m_projectPath in the order of arrBooksPages.
        Return New LineFromFile With {.m_projectPath = folder, .arrBooksPages = list}
    End Function

    <Fact>
    Public Sub TheLineViewerShowsLineNOfEachPageAndTheTextFromColumnM()
        Using viewer As LineFromFile = NewViewer("<html>" & vbCrLf & "<body>first page</body>", "<html>" & vbCrLf & "<body>second page</body>")
            viewer.Show()
            Dim text = Function(name As String) viewer.Controls(name).Text
            Assert.Equal("<html>", text("txtLine"))
            Assert.Equal("p0.htm", text("lblFile"))
            ' Before a column is entered, the column box shows "Err".
            Assert.Equal("Err", text("txtChar"))
            viewer.Controls("txtCharNumber").Text = "7"
            CallPrivate(viewer, "btnNextLine_Click", viewer, EventArgs.Empty)
            Assert.Equal("2", text("txtLineNumber"))
            Assert.Equal("first page</body>", text("txtChar"))
            CallPrivate(viewer, "btnNextFile_Click", viewer, EventArgs.Empty)
            Assert.Equal("p1.htm", text("lblFile"))
            Assert.Equal("<body>second page</body>", text("txtLine"))
            ' Past the last page, Next file wraps around to p0.htm.
            CallPrivate(viewer, "btnNextFile_Click", viewer, EventArgs.Empty)
            Assert.Equal("p0.htm", text("lblFile"))
            viewer.Controls("txtLineNumber").Text = "1"
            ' Enter in the line box jumps to the line typed there.
            CallPrivate(viewer.Controls("txtLineNumber"), "OnKeyDown", New KeyEventArgs(Keys.Enter))
            Assert.Equal("<html>", text("txtLine"))
        End Using
    End Sub

    <Fact>
    Public Sub ALinePastTheEndIsReportedNotThrownByNextLineOrNextFile()
        Using viewer As LineFromFile = NewViewer("one line")
            viewer.Show()
            Dim reported As New StringWriter
            Dim oldError As TextWriter = Console.Error
            Console.SetError(reported)
            Try
                CallPrivate(viewer, "btnNextLine_Click", viewer, EventArgs.Empty)
                Assert.Contains("IndexOutOfRangeException", reported.ToString)
                reported.GetStringBuilder().Clear()
                ' With a single page, Next file wraps to the same page, meets the same missing
                ' line, and reports it again.
                CallPrivate(viewer, "btnNextFile_Click", viewer, EventArgs.Empty)
            Finally
                Console.SetError(oldError)
            End Try
            Assert.Contains("IndexOutOfRangeException", reported.ToString)
            ' After both failures the shown line stays unchanged.
            Assert.Equal("one line", viewer.Controls("txtLine").Text)
        End Using
    End Sub
End Class
