''' <summary>
''' Messages for the codes the scanner library returns. -57 and -66 are outcomes that are no fault;
''' the caller does not show them.
''' </summary>
Module ScanErrors
    Public Function ScanErrorHandler(ByVal iCode As Integer) As String
        Select Case iCode
            Case 0
                Return "No error."
            Case -1
                Return "No TWAIN source manager was found. Check the scanner installation."
            Case -2
                Return "The scanner was not found. Check the scanner name in the settings."
            Case -3
                Return "The scanner is not open."
            Case -4
                Return "There is no document in the scanner."
            Case -5
                Return "The scanned page could not be read."
            Case -6
                Return "The scanner does not accept this setting."
            Case -7
                Return "There is no scanned image."
            Case -57
                Return "The scanner is already open."
            Case -66
                Return "Scanning was stopped."
            Case Else
                Return "Scanner error " + iCode.ToString() + "."
        End Select
    End Function
End Module
