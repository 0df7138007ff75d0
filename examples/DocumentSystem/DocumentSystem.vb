' Example of the document system's call: opens the RentaLor window for one member with the image
' files given, and keeps the message loop running until the window closes.
' Usage: DocumentSystem.exe SSN MEMBERNO [--cropped] FILE...   (--cropped: the first file is a cropped face)
Module DocumentSystem
    Sub Main(ByVal args() As String)
        Dim bCropped As Boolean = args.Length > 2 AndAlso args(2) = "--cropped"
        Dim iFirst As Integer = If(bCropped, 3, 2)
        If args.Length <= iFirst Then
            Console.Error.WriteLine("usage: DocumentSystem.exe SSN MEMBERNO [--cropped] FILE...")
            Environment.Exit(2)
        End If
        Dim table As New DataTable("Images")
        table.Columns.Add("Image", GetType(Byte()))
        For Each column As String In {"MemberNo", "IsCropped", "DMSDocID", "CDPXMLFilename", "IsLinkedToSSN"}
            table.Columns.Add(column)
        Next
        For i As Integer = iFirst To args.Length - 1
            table.Rows.Add(File.ReadAllBytes(args(i)), args(1), If(bCropped AndAlso i = iFirst, "1", "0"), "DOC-" + Path.GetFileNameWithoutExtension(args(i)), Path.GetFileName(args(i)) + ".xml", "1")
        Next
        Call New RentaLor.RentaLorLibrary().ShowScanIDWindow(args(0), table)
        If Application.OpenForms.Count > 0 Then
            AddHandler Application.OpenForms(0).FormClosed, Sub(sender, e) Application.ExitThread()
            Application.Run()
        End If
    End Sub
End Module
