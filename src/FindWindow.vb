' Keeps named Boolean flags in remoting context data slots, so the program can tell whether it is
' already marked as running and can signal a focus request. CheckContext is the shared
' test-and-set: it reports True only when a flag already holds True, and otherwise stores the
' given value. InstanceRunning and SetRentaLorFocus both call it with True, each on its own slot.
' CloseContext clears a flag and frees its slot so that a later check starts fresh.
Imports System.Runtime.Remoting.Contexts
Imports System.Windows
Imports System.Data.DataException

Module FindWindow

    ' Variables for AppDomain and Context Data Slots 
    Public Const DATA_SLOT_NAME As String = "RentaLor"
    ''' <summary>
    ''' This is a separate slot from DATA_SLOT_NAME, so a focus request never changes the running
    ''' flag.
    ''' </summary>
    Public Const DATA_SLOT_SETFOCUS As String = "RentaLor::SET_FOCUS"


    '------------------------------------------------------------------------------------------------------------
    'Name: 	            SetRentaLorFocus()
    'Language: 	        VB.Net
    '------------------------------------------------------------------------------------------------------------
    Public Sub SetRentaLorFocus()
        ' The message box blocks until it is dismissed, so the focus flag is set only after the
        ' user closes it; the result of CheckContext is ignored here.
        Try
            MsgBox("RentaLor already running.")
            CheckContext(DATA_SLOT_SETFOCUS, True)
        Catch ex As Exception
            ProcessError("FindWindow::SetRentaLorFocus", ex)
        End Try
    End Sub

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            CheckContext()
    'Language: 	        VB.Net
    '------------------------------------------------------------------------------------------------------------
    Public Function CheckContext(ByVal sContext As String, ByVal bValue As Boolean) As Boolean

        ' The result stays False on every path except a slot that already holds True, including
        ' when an exception is caught and logged. Example: a first call with True finds no value,
        ' stores True and returns False; a second call returns True without writing.
        CheckContext = False
        Try
            If Not System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext) Is Nothing Then
                ' A slot holding Nothing or a non-Boolean value is treated as unset and is
                ' overwritten with bValue.
                If TypeOf System.Runtime.Remoting.Contexts.Context.GetData(System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext)) Is Boolean Then
                    If CBool(System.Runtime.Remoting.Contexts.Context.GetData(System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext))) Then
                        CheckContext = True
                    Else
                        System.Runtime.Remoting.Contexts.Context.SetData(System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext), bValue)
                    End If
                Else
                    System.Runtime.Remoting.Contexts.Context.SetData(System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext), bValue)
                End If
            Else
                System.Runtime.Remoting.Contexts.Context.SetData(System.Runtime.Remoting.Contexts.Context.AllocateNamedDataSlot(sContext), bValue)
            End If
        Catch ex As Exception
            ProcessError("FindWindow::CheckContext", ex)
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            InstanceRunning()
    'Language: 	        VB.Net
    '------------------------------------------------------------------------------------------------------------
    Public Function InstanceRunning() As Boolean
        Return CheckContext(DATA_SLOT_NAME, True)
    End Function

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            CloseContext()
    'Language: 	        VB.Net
    '------------------------------------------------------------------------------------------------------------
    Public Sub CloseContext(ByVal sContext As String)
        ' False is written before the slot is freed, so the flag ends False even if freeing fails
        ' and the error is only logged.
        Try
            If Not System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext) Is Nothing Then
                System.Runtime.Remoting.Contexts.Context.SetData(System.Runtime.Remoting.Contexts.Context.GetNamedDataSlot(sContext), False)
            Else
                System.Runtime.Remoting.Contexts.Context.SetData(System.Runtime.Remoting.Contexts.Context.AllocateNamedDataSlot(sContext), False)
            End If
            System.Runtime.Remoting.Contexts.Context.FreeNamedDataSlot(sContext)
        Catch ex As Exception
            ProcessError("FindWindow::CloseContext", ex)
        End Try
    End Sub
End Module
