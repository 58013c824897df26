' Usage: Example.exe picture x y bordermode tolerance RGBorHSLmod rcomp gcomp bcomp [BackColor]
' BackColor is a colour name or #RRGGBB; without it Color.Empty is passed.
Module Program
    Sub Main(args As String())
        Dim picture As New Bitmap(Image.FromFile(args(0)))
        Dim backColor As Color = If(args.Length > 9, ColorTranslator.FromHtml(args(9)), Color.Empty)
        Dim selection As New ImageAreaSelectionTest.ImageAreaSelect()
        Using g As Graphics = Graphics.FromImage(picture)
            Dim last As Integer = selection.areaselection(g, picture.Width, picture.Height, CInt(args(3)), CInt(args(4)), CInt(args(1)), CInt(args(2)), CInt(args(5)), CInt(args(6)), CInt(args(7)), CInt(args(8)), backColor)
            Console.WriteLine("areaselection: " & last)
            Console.WriteLine("amountoflines: " & selection.amountoflines)
            Console.WriteLine("linelength: " & selection.linelength)
            For i As Integer = 0 To last
                Console.WriteLine(selection.resultX(i) & "," & selection.resultY(i))
            Next
        End Using
    End Sub
End Module
