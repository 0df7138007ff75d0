' Stand-in for the Excella (STX) scanner. Its device is a source folder of the scanner library
' stand-in (see Twain.vb): SetExcella finds it by name, and each GetDocument feeds the next file in
' name order that this process has not fed yet.
Namespace STXWrapper

    Public Class STXScanner
        Private Shared s_sLastFed As String = ""
        Private m_sFolder As String = Nothing
        Private m_bColor As Boolean = True
        Private m_iTimeout As Integer = 0

        ''' <summary>True when the device is there.</summary>
        Public Function SetExcella(ByVal name As String, ByVal isColor As Boolean, ByVal timeoutMs As Integer) As Boolean
            m_sFolder = ScannerLibrary.Twain.SourceFolder(name)
            m_bColor = isColor
            m_iTimeout = timeoutMs
            Return m_sFolder IsNot Nothing
        End Function

        ''' <summary>The next document as JPEG bytes, in colour or grayscale as set; Nothing when none comes before the timeout.</summary>
        Public Function GetDocument() As Byte()
            If m_sFolder Is Nothing Then Return Nothing
            Dim deadline As Date = Now.AddMilliseconds(m_iTimeout)
            Do
                Dim file As String = Array.Find(ScannerLibrary.Twain.Pages(m_sFolder), Function(f) String.CompareOrdinal(f, s_sLastFed) > 0)
                If file IsNot Nothing Then
                    s_sLastFed = file
                    Dim whole As New ScannerLibrary.RECT With {.right = Integer.MaxValue, .bottom = Integer.MaxValue}
                    Using bmp As Bitmap = ScannerLibrary.Twain.Acquire(file, whole, 200, 200, m_bColor)
                        Return ScannerLibrary.Twain.EncodeJpeg(bmp, 90)
                    End Using
                End If
                If Now >= deadline Then Return Nothing
                Threading.Thread.Sleep(100)
            Loop
        End Function

        Public Sub ClosePort()
            m_sFolder = Nothing
        End Sub
    End Class
End Namespace
