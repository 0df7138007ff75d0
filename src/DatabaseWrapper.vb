Imports System.Data.SqlClient
''' <summary>
''' Thin wrapper over the image stored procedures. Every call opens its own connection from the
''' string given to the constructor. No method throws: failures go to ProcessError and come back as
''' 0, False or Nothing.
''' </summary>
Class DatabaseWrapper
    Private m_sConnectionString As String = ""
    Public Sub New(ByVal ConnectionString As String)
        m_sConnectionString = ConnectionString
    End Sub

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            CheckConnection()
    'Language: 	        VB.Net
    'Summary: 	        Attempt to open a SQL connection. Returns False on error.
    '---------------------------------------------------------------------------------------------------------------
    Public Function CheckConnection() As Boolean

        CheckConnection = False

        Try
            ' The connection is opened only to prove that the string and server work, then closed.
            ' Any exception, including a malformed connection string, yields False.
            Dim oConnection As SqlConnection
            oConnection = New SqlConnection(m_sConnectionString)
            oConnection.Open()
            oConnection.Close()
            CheckConnection = True
        Catch ex As Exception
            CheckConnection = False
        End Try

    End Function

    'Note: The only time the memberno is important is in the event that there are more than 2 images found 
    'assigned to the passed-in identifier no. If no memberno is passed in, an error is thrown (even if 
    'one of the 2 image found is assigned to another memberno). If a memberno is passed in, the operation
    'will succeed if one of the image rows (core or cropped) is for the correct identifier no and the
    'other row is either matching as well, or has no identifier no.The rationale for this is to minimize the 
    'number of times where the MemberNo is not passed in correctly. we only enforce this logic for cases
    'where more than 2 images are found.
    Public Function LoadImages(ByVal IdentifierNo As String, Optional ByVal MemberNo As String = "") As DataSet
        ' Returns Nothing, not an empty DataSet, when the call fails, so callers must check before
        ' reading tables.
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SelectMemberIdImages"

            cmd.Parameters.Add("IdentifierNo", SqlDbType.NVarChar)
            cmd.Parameters("IdentifierNo").Value = IdentifierNo

            cmd.Parameters.Add("MemberNo", SqlDbType.NVarChar)
            ' An omitted MemberNo goes to the procedure as an empty string, not as NULL.
            cmd.Parameters("MemberNo").Value = MemberNo

            Dim da As New SqlDataAdapter
            da.SelectCommand = cmd
            Dim ds As New DataSet

            oConnection.Open()
            ' Each result set the procedure returns becomes its own table in the DataSet, in order
            ' (Table, Table1, ...).
            da.Fill(ds)
            oConnection.Close()

            Return ds
        Catch ex As Exception
            ProcessError("DatabaseWrapper::LoadImages", ex)
            oConnection.Close()
            ' Only the identifier is logged, after the exception, so the failing lookup can be
            ' traced.
            WriteToLog("DatabaseWrapper::LoadImages", "IdentifierNo:" & IdentifierNo)
            Return Nothing
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            SaveNewImage()
    'Language: 	        VB.Net
    'Summary: 	        executes a stored procedure that inserts image into the MemberIdImage table. Returns the ID of the 
    '                   inserted row on success, or 0 on failure.
    '---------------------------------------------------------------------------------------------------------------
    Public Function SaveNewImage(ByVal IdentifierNo As String, ByVal IDImage() As Byte, ByVal CroppedImage() As Byte, ByVal IsLinked As Integer, ByVal sMemberNo As String) As Integer
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "InsertMemberIdImage"

            cmd.Parameters.Add("IdentifierNo", SqlDbType.NVarChar)
            cmd.Parameters.Add("ID_no", SqlDbType.Int)
            cmd.Parameters.Add("ID_pic", SqlDbType.Image)
            cmd.Parameters.Add("Crop_id_pic", SqlDbType.Image)
            cmd.Parameters.Add("DateScanned", SqlDbType.DateTime)
            cmd.Parameters.Add("IsLinked", SqlDbType.TinyInt)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)
            cmd.Parameters.Add("MemberNo", SqlDbType.NChar)

            ' The row ID comes back through the procedure's RETURN value, which can only be read
            ' after ExecuteNonQuery completes.
            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            cmd.Parameters("IdentifierNo").Value = IdentifierNo
            cmd.Parameters("ID_no").Value = 0 'IDNo will be obsolete, but we must still pass it in
            cmd.Parameters("ID_pic").Value = IDImage
            cmd.Parameters("Crop_id_pic").Value = CroppedImage
            ' The scan time comes from this machine's local clock, not from the server.
            cmd.Parameters("DateScanned").Value = Now
            cmd.Parameters("IsLinked").Value = IsLinked
            cmd.Parameters("MemberNo").Value = sMemberNo


            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            ' The return value is converted to Integer here. Because 0 also means failure, a
            ' procedure that returns 0 cannot be told apart from an exception.
            SaveNewImage = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::SaveNewImage", ex)
            oConnection.Close()
            SaveNewImage = 0
        End Try

    End Function

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            UpdateImageByDMSDocID()
    'Language: 	        VB.Net
    'Summary: 	        executes a stored procedure that updates image in the MemberIdImage table. Returns the ID of the 
    '                   updated row on success, or 0 on failure.
    '---------------------------------------------------------------------------------------------------------------

    Public Function UpdateImageByDMSDocID(ByVal DMSDocID As String, ByVal CroppedDMSDocID As String, ByVal IdentifierNo As String, ByVal IDImage() As Byte, ByVal CroppedImage() As Byte, ByVal IsLinked As Integer, ByVal IDImageChanged As Boolean, ByVal sMemberNo As String) As Integer
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateMemberIdImageByRemoteID"

            cmd.Parameters.Add("RemoteID", SqlDbType.NVarChar)
            cmd.Parameters.Add("CroppedRemoteID", SqlDbType.NVarChar)
            cmd.Parameters.Add("IdentifierNo", SqlDbType.NVarChar)
            cmd.Parameters.Add("ID_no", SqlDbType.Int)
            cmd.Parameters.Add("ID_pic", SqlDbType.Image)
            cmd.Parameters.Add("Crop_id_pic", SqlDbType.Image)
            cmd.Parameters.Add("IsLinked", SqlDbType.TinyInt)
            cmd.Parameters.Add("IDImageChanged", SqlDbType.Bit)
            cmd.Parameters.Add("MemberNo", SqlDbType.NChar)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)

            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            cmd.Parameters("RemoteID").Value = DMSDocID
            ' An empty cropped document ID is sent as NULL rather than as an empty string. Any
            ' other value is passed through unchanged.
            If CroppedDMSDocID <> "" Then
                cmd.Parameters("CroppedRemoteID").Value = CroppedDMSDocID
            Else
                cmd.Parameters("CroppedRemoteID").Value = DBNull.Value
            End If
            cmd.Parameters("IdentifierNo").Value = IdentifierNo
            cmd.Parameters("ID_no").Value = 0 'IDNo will be obsolete, but we must still pass it in
            cmd.Parameters("ID_pic").Value = IDImage
            cmd.Parameters("Crop_id_pic").Value = CroppedImage
            cmd.Parameters("IsLinked").Value = IsLinked
            ' The flag goes to the Bit parameter as 1 or 0.
            cmd.Parameters("IDImageChanged").Value = IIf(IDImageChanged = True, 1, 0)
            cmd.Parameters("MemberNo").Value = sMemberNo


            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            ' Returns whatever the procedure returns; 0 is also the failure value.
            UpdateImageByDMSDocID = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::SaveNewImage", ex)
            oConnection.Close()
            UpdateImageByDMSDocID = 0
        End Try

    End Function
    ''' <summary>
    ''' Same as UpdateImageByDMSDocID, but the row is chosen by its database ID instead of by
    ''' document IDs, and no cropped document ID is sent. Returns the procedure's value, or 0 on
    ''' failure.
    ''' </summary>
    Public Function UpdateImageByID(ByVal ID As Int32, ByVal IdentifierNo As String, ByVal IDImage() As Byte, ByVal CroppedImage() As Byte, ByVal IsLinked As Integer, ByVal IDImageChanged As Boolean, ByVal sMemberNo As String) As Integer
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "UpdateMemberIdImageByID"

            cmd.Parameters.Add("ID", SqlDbType.Int)
            cmd.Parameters.Add("IdentifierNo", SqlDbType.NVarChar)
            cmd.Parameters.Add("ID_no", SqlDbType.Int)
            cmd.Parameters.Add("ID_pic", SqlDbType.Image)
            cmd.Parameters.Add("Crop_id_pic", SqlDbType.Image)
            cmd.Parameters.Add("IsLinked", SqlDbType.TinyInt)
            cmd.Parameters.Add("IDImageChanged", SqlDbType.Bit)
            cmd.Parameters.Add("MemberNo", SqlDbType.NChar)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)

            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            cmd.Parameters("ID").Value = ID
            cmd.Parameters("IdentifierNo").Value = IdentifierNo
            cmd.Parameters("ID_no").Value = 0 'IDNo will be obsolete, but we must still pass it in
            cmd.Parameters("ID_pic").Value = IDImage
            cmd.Parameters("Crop_id_pic").Value = CroppedImage
            cmd.Parameters("IsLinked").Value = IsLinked
            cmd.Parameters("IDImageChanged").Value = IIf(IDImageChanged = True, 1, 0)
            cmd.Parameters("MemberNo").Value = sMemberNo


            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            UpdateImageByID = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::SaveNewImage", ex)
            oConnection.Close()
            UpdateImageByID = 0
        End Try

    End Function
    '------------------------------------------------------------------------------------------------------------
    'Name: 	            RemoveImage()
    'Language: 	        VB.Net
    'Summary: 	        executes a stored procedure that removes an image row in the MemberIDImage Table.
    '                   Returns the value returned by the procedure on success, or 0 on failure.
    '---------------------------------------------------------------------------------------------------------------
    Public Function RemoveImageByDatabaseID(ByVal id As Integer, ByVal IdentifierNo As String) As Integer
        ' Passes no document ID, so the row is identified by database ID alone.
        Return RemoveImage(id, Nothing, IdentifierNo)
    End Function
    Public Function RemoveImageByDMSDocID(ByVal id As String, ByVal IdentifierNo As String) As Integer
        ' Passing 0 makes RemoveImage send ID as NULL, so the row is matched by the document ID.
        Return RemoveImage(0, id, IdentifierNo)
    End Function

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            RemoveCroppedImage()
    'Language: 	        VB.Net
    'Summary: 	        executes a stored procedure that clears the cropped image of a row in the MemberIDImage Table.
    '                   Returns the value returned by the procedure on success, or 0 on failure.
    '---------------------------------------------------------------------------------------------------------------
    Public Function RemoveCroppedImage(ByVal ParentID As Integer, ByVal DMSDocID As String, ByVal IdentifierNo As String) As Integer
        ' Uses the same procedure as RemoveImage but sets ClearCrop, which the summary above says
        ' clears only the cropped image.
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "RemoveMemberIdImage"

            cmd.Parameters.Add("ID", SqlDbType.Int)
            cmd.Parameters.Add("RemoteID", SqlDbType.NVarChar)
            cmd.Parameters.Add("ClearCrop", SqlDbType.Bit)
            cmd.Parameters.Add("IdentifierNo", SqlDbType.NVarChar)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)

            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            ' An ID of 0 or less is sent as NULL, leaving the document ID to identify the row.
            If ParentID > 0 Then
                cmd.Parameters("ID").Value = ParentID
            Else
                cmd.Parameters("ID").Value = DBNull.Value
            End If
            cmd.Parameters("RemoteID").Value = DMSDocID
            cmd.Parameters("ClearCrop").Value = 1
            cmd.Parameters("IdentifierNo").Value = IdentifierNo

            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            RemoveCroppedImage = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::RemoveImage", ex)
            oConnection.Close()
            RemoveCroppedImage = 0
        End Try
    End Function

    '------------------------------------------------------------------------------------------------------------
    'Name: 	            SetConfirmation()
    'Language: 	        VB.Net
    'Summary: 	        executes a stored procedure that sets the confirmation of an image row in the MemberIDImage Table.
    '                   Returns the value returned by the procedure on success, or 0 on failure.
    '---------------------------------------------------------------------------------------------------------------
    Public Function SetConfirmation(ByVal ID As Integer, ByVal DMSDocID As String) As Integer
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "SetMemberIdImageConfirmation"

            cmd.Parameters.Add("ID", SqlDbType.Int)
            cmd.Parameters.Add("RemoteID", SqlDbType.NVarChar)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)
            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            ' As in the remove calls, an ID of 0 or less is sent as NULL and the document ID
            ' identifies the row.
            If ID > 0 Then
                cmd.Parameters("ID").Value = ID
            Else
                cmd.Parameters("ID").Value = DBNull.Value
            End If
            cmd.Parameters("RemoteID").Value = DMSDocID

            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            SetConfirmation = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::SetConfirmation", ex)
            oConnection.Close()
            SetConfirmation = 0
        End Try
    End Function


    ''' <summary>
    ''' Returns True when the procedure's return value is non-zero: 1 gives True, 0 gives False. A
    ''' failed call also gives False, the same answer as "not removed".
    ''' </summary>
    Public Function IsMemberIDImageRemoved(ByVal DMSDocID As String) As Boolean
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand
        cmd.Connection = oConnection

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "IsMemberIDImageRemoved"

            cmd.Parameters.Add("RemoteID", SqlDbType.NVarChar)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)

            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            cmd.Parameters("RemoteID").Value = DMSDocID

            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            IsMemberIDImageRemoved = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::IsMemberIDImageRemoved", ex)
            oConnection.Close()
            IsMemberIDImageRemoved = False
        End Try
    End Function

    ''' <summary>
    ''' Shared by both RemoveImageBy wrappers. Unlike RemoveCroppedImage, no ClearCrop parameter is
    ''' sent here.
    ''' </summary>
    Private Function RemoveImage(ByVal DatabaseID As Integer, ByVal DMSDocID As String, ByVal IdentifierNo As String) As Integer
        Dim oConnection As New SqlConnection(m_sConnectionString)
        Dim cmd As New SqlCommand

        Try
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandText = "RemoveMemberIdImage"

            cmd.Parameters.Add("ID", SqlDbType.Int)
            cmd.Parameters.Add("RemoteID", SqlDbType.NVarChar)
            cmd.Parameters.Add("IdentifierNo", SqlDbType.NVarChar)
            cmd.Parameters.Add("ReturnValue", SqlDbType.Int)

            cmd.Parameters("ReturnValue").Direction = ParameterDirection.ReturnValue

            ' An ID of 0 or less is sent as NULL, leaving the document ID to identify the row.
            If DatabaseID > 0 Then
                cmd.Parameters("ID").Value = DatabaseID
            Else
                cmd.Parameters("ID").Value = DBNull.Value
            End If
            cmd.Parameters("RemoteID").Value = DMSDocID
            cmd.Parameters("IdentifierNo").Value = IdentifierNo

            ' The command must have its connection before the Open and ExecuteNonQuery calls
            ' below.
            cmd.Connection = oConnection

            oConnection.Open()
            cmd.ExecuteNonQuery()
            oConnection.Close()

            RemoveImage = cmd.Parameters("ReturnValue").Value
        Catch ex As Exception
            ProcessError("DatabaseWrapper::RemoveImage", ex)
            oConnection.Close()
            RemoveImage = 0
        End Try
    End Function

End Class
