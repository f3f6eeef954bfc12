Imports Author

Public Class RtfSaverTests
    <Fact>
    Public Sub WritesEachFormatAsItsRtfParagraph()
        ' A random subfolder keeps separate runs from writing the same file.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Try
            Dim r As New RtfSaver()
            r.AddLine("书名", RtfFormat.Titel)
            r.AddLine("第一卷", RtfFormat.ScendTitel)
            r.AddLine("小标题", RtfFormat.GroupTitel)
            r.AddLine("正文", RtfFormat.Text)
            r.AddLine("第一章", RtfFormat.CenterTitel)
            r.AddLine("加粗", RtfFormat.Bolid)
            ' Backslashes and braces in the text are escaped, so they are not read as markup.
            r.AddLine("{a\b}", RtfFormat.Text)
            ' Any extension other than a lower-case ".rtf" is replaced.
            r.Save(Path.Combine(dir, "book.RTF"))
            ' The test reads "book.rtf", not "book.RTF", to check that the extension is replaced;
            ' GB2312 matches the code page 936 asserted next.
            Dim text As String = File.ReadAllText(Path.Combine(dir, "book.rtf"), Encoding.GetEncoding("GB2312"))
            Assert.StartsWith("{\rtf1\ansi\ansicpg936", text)
            ' \fs counts half-points, so Titel's \fs60 is 30 pt and Text's \fs24 is 12 pt; only
            ' Titel and ScendTitel carry \qc, and the closing brace must come right after the last
            ' \par.
            Assert.Contains("\viewkind4\uc1" &
                            "\pard\sl276\slmult1\qc\lang2052\b\f0\fs60 书名\par" & vbCrLf &
                            "\pard\sl276\slmult1\qc\lang2052\b\f0\fs44 第一卷\par" & vbCrLf &
                            "\pard\sl276\slmult1\b\fs48 小标题\par" & vbCrLf &
                            "\pard\b0\sl276\slmult1\fs24 正文\par" & vbCrLf &
                            "\pard\sl276\slmult1\b\fs32 第一章\par" & vbCrLf &
                            "\pard\b0\b\fs24 加粗\par" & vbCrLf &
                            "\pard\b0\sl276\slmult1\fs24 \{a\\b\}\par" & vbCrLf & "}", text)
        Finally
            ' Deletes the folder and its contents even when an assertion fails.
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
