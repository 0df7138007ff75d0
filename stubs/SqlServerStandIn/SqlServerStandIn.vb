' Stand-in for the teller client's SQL Server. It speaks the part of TDS 7.4 that RentaLor's
' DatabaseWrapper uses (PRELOGIN without encryption, LOGIN7, RPC calls of stored procedures) on a
' loopback port, and does the MemberIdImage procedures' work on its own rows, kept in a data file.
' Usage: SqlServerStandIn PORT LOGIN PASSWORD DATAFILE
Imports System.Net
Imports System.Net.Sockets

Module SqlServerStandIn
    Private Const TOKEN_DONE As Byte = &HFD
    Private Const TOKEN_DONEPROC As Byte = &HFE
    Private Const TOKEN_DONEINPROC As Byte = &HFF
    Private ReadOnly COLLATION() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Private m_sLogin As String
    Private m_sPassword As String
    Private m_sDataFile As String
    Private ReadOnly m_Rows As New DataTable("MemberIdImage")

    ''' <summary>An error a procedure raises, with its SQL Server error number.</summary>
    Private Class ProcedureError
        Inherits Exception
        Public ReadOnly Number As Integer
        Public Sub New(ByVal number As Integer, ByVal message As String)
            MyBase.New(message)
            Me.Number = number
        End Sub
    End Class

    Sub Main(ByVal args() As String)
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: SqlServerStandIn PORT LOGIN PASSWORD DATAFILE")
            Environment.Exit(2)
        End If
        m_sLogin = args(1)
        m_sPassword = args(2)
        m_sDataFile = args(3)
        With m_Rows.Columns
            .Add("ID", GetType(Integer))
            .Add("IdentifierNo", GetType(String))
            .Add("ID_no", GetType(Integer))
            .Add("ID_pic", GetType(Byte()))
            .Add("Parent_id", GetType(Integer))
            .Add("DateSend", GetType(Date))
            .Add("DateConfirm", GetType(Date))
            .Add("RemoteID", GetType(String))
            .Add("ResendCount", GetType(Integer))
            .Add("DateScanned", GetType(Date))
            .Add("IsLinked", GetType(Byte))
            .Add("Removed", GetType(Boolean))
            .Add("MemberNo", GetType(String))
            .Add("External#2", GetType(String))
        End With
        If File.Exists(m_sDataFile) Then m_Rows.ReadXml(m_sDataFile)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + args(0))
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Threading.Thread(Sub() Serve(client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim bLoggedIn As Boolean = False
            Try
                Do
                    Dim type As Byte
                    Dim message() As Byte = ReadMessage(stream, type)
                    If message Is Nothing Then Exit Do
                    Select Case type
                        Case &H12
                            SendMessage(stream, PreloginResponse())
                        Case &H10
                            bLoggedIn = CheckLogin(message)
                            If Not bLoggedIn Then
                                SendMessage(stream, ErrorTokens(18456, 14, "Login failed for user '" + Field(message, 40) + "'.", "", TOKEN_DONE))
                                Exit Do
                            End If
                            SendMessage(stream, LoginResponse())
                        Case &H3
                            If Not bLoggedIn Then Exit Do
                            SendMessage(stream, RunProcedure(message))
                        Case &H6
                            SendMessage(stream, Done(TOKEN_DONE, &H20, 0, 0))
                        Case Else
                            SendMessage(stream, ErrorTokens(40000, 16, "Only stored procedure calls are served.", "", TOKEN_DONE))
                    End Select
                Loop
            Catch ex As IOException
                ' the client went away
            End Try
        End Using
    End Sub

    ' ---- Packets: an 8-byte header (type, status, big-endian length, ...) before each part of a message.

    Private Function ReadExact(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim offset As Integer = 0
        While offset < count
            Dim n As Integer = stream.Read(buffer, offset, count - offset)
            If n <= 0 Then Return Nothing
            offset += n
        End While
        Return buffer
    End Function

    ''' <summary>All packets of one message, up to the one marked end of message; Nothing when the client has gone.</summary>
    Private Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header() As Byte = ReadExact(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim body() As Byte = ReadExact(stream, header(2) * 256 + header(3) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    ''' <summary>Sends a tabular result in packets of at most 4096 bytes.</summary>
    Private Sub SendMessage(ByVal stream As Stream, ByVal data() As Byte)
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim n As Integer = Math.Min(4096 - 8, data.Length - offset)
            Dim status As Byte = If(offset + n >= data.Length, CByte(1), CByte(0))
            Dim header() As Byte = {4, status, CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, CByte(packetId Mod 256), 0}
            stream.Write(header, 0, 8)
            stream.Write(data, offset, n)
            offset += n
            packetId += 1
        Loop While offset < data.Length
        stream.Flush()
    End Sub

    ' ---- Login

    Private Function PreloginResponse() As Byte()
        ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS, each token, offset, length.
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                           11, 0, &HC, &H38, 0, 0, 2, 0, 0}
    End Function

    ''' <summary>A LOGIN7 string: its offset and length in characters stand at the position given.</summary>
    Private Function Field(ByVal login() As Byte, ByVal position As Integer) As String
        Return Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, position), BitConverter.ToUInt16(login, position + 2) * 2)
    End Function

    Private Function CheckLogin(ByVal login() As Byte) As Boolean
        ' The protocol sends each password byte with its nibbles swapped and XORed with A5.
        Dim offset As Integer = BitConverter.ToUInt16(login, 44)
        Dim password(BitConverter.ToUInt16(login, 46) * 2 - 1) As Byte
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = login(offset + i) Xor &HA5
            password(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Return String.Equals(Field(login, 40), m_sLogin, StringComparison.OrdinalIgnoreCase) AndAlso Encoding.Unicode.GetString(password) = m_sPassword
    End Function

    Private Function LoginResponse() As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(Token(&HE3, Sub(t)
                               t.Write(CByte(1))
                               BVarChar(t, "VALNEVIKTeller4")
                               BVarChar(t, "master")
                           End Sub))
        w.Write(Token(&HE3, Sub(t)
                               t.Write(CByte(7))
                               t.Write(CByte(5))
                               t.Write(COLLATION)
                               t.Write(CByte(0))
                           End Sub))
        w.Write(Token(&HAD, Sub(t)
                               t.Write(CByte(1))
                               t.Write(New Byte() {&H74, 0, 0, 4})
                               BVarChar(t, "SQL Server stand-in")
                               t.Write(New Byte() {11, 0, &HC, &H38})
                           End Sub))
        w.Write(Done(TOKEN_DONE, 0, 0, 0))
        Return ms.ToArray()
    End Function

    ' ---- Tokens

    Private Sub BVarChar(ByVal w As BinaryWriter, ByVal s As String)
        w.Write(CByte(s.Length))
        w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token whose contents follow a two-byte length.</summary>
    Private Function Token(ByVal type As Byte, ByVal contents As Action(Of BinaryWriter)) As Byte()
        Dim body As New MemoryStream
        contents(New BinaryWriter(body))
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(type)
        w.Write(CUShort(body.Length))
        w.Write(body.ToArray())
        Return ms.ToArray()
    End Function

    Private Function Done(ByVal type As Byte, ByVal status As UShort, ByVal command As UShort, ByVal rowCount As Long) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(type)
        w.Write(status)
        w.Write(command)
        w.Write(rowCount)
        Return ms.ToArray()
    End Function

    Private Function ErrorTokens(ByVal number As Integer, ByVal severity As Byte, ByVal text As String, ByVal procedure As String, ByVal doneType As Byte) As Byte()
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        w.Write(Token(&HAA, Sub(t)
                               t.Write(number)
                               t.Write(CByte(1))
                               t.Write(severity)
                               t.Write(CUShort(text.Length))
                               t.Write(Encoding.Unicode.GetBytes(text))
                               BVarChar(t, "")
                               BVarChar(t, procedure)
                               t.Write(1)
                           End Sub))
        w.Write(Done(doneType, 2, 0, 0))
        Return ms.ToArray()
    End Function

    ''' <summary>COLMETADATA and ROW tokens for a table of the stand-in's column types.</summary>
    Private Sub WriteResultSet(ByVal w As BinaryWriter, ByVal table As DataTable)
        w.Write(CByte(&H81))
        w.Write(CUShort(table.Columns.Count))
        For Each column As DataColumn In table.Columns
            w.Write(0UI)
            w.Write(CUShort(1))
            Select Case Type.GetTypeCode(column.DataType)
                Case TypeCode.Int32
                    w.Write(New Byte() {&H26, 4})
                Case TypeCode.Byte
                    w.Write(New Byte() {&H26, 1})
                Case TypeCode.Boolean
                    w.Write(New Byte() {&H68, 1})
                Case TypeCode.DateTime
                    w.Write(New Byte() {&H6F, 8})
                Case TypeCode.String
                    w.Write(CByte(&HE7))
                    w.Write(CUShort(8000))
                    w.Write(COLLATION)
                Case Else
                    w.Write(CByte(&HA5))
                    w.Write(UShort.MaxValue)
            End Select
            BVarChar(w, column.ColumnName)
        Next
        For Each row As DataRow In table.Rows
            w.Write(CByte(&HD1))
            For Each column As DataColumn In table.Columns
                Dim value As Object = row(column)
                Select Case Type.GetTypeCode(column.DataType)
                    Case TypeCode.Int32, TypeCode.Byte, TypeCode.Boolean, TypeCode.DateTime
                        If IsDBNull(value) Then
                            w.Write(CByte(0))
                        ElseIf TypeOf value Is Integer Then
                            w.Write(CByte(4))
                            w.Write(CInt(value))
                        ElseIf TypeOf value Is Date Then
                            Dim d As Date = CDate(value)
                            w.Write(CByte(8))
                            w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 3 / 10)))
                        Else
                            w.Write(CByte(1))
                            w.Write(CByte(If(TypeOf value Is Boolean, If(CBool(value), 1, 0), value)))
                        End If
                    Case TypeCode.String
                        If IsDBNull(value) Then
                            w.Write(UShort.MaxValue)
                        Else
                            Dim bytes() As Byte = Encoding.Unicode.GetBytes(CStr(value))
                            w.Write(CUShort(bytes.Length))
                            w.Write(bytes)
                        End If
                    Case Else
                        If IsDBNull(value) Then
                            w.Write(ULong.MaxValue)
                        Else
                            Dim bytes() As Byte = CType(value, Byte())
                            w.Write(CULng(bytes.Length))
                            If bytes.Length > 0 Then
                                w.Write(bytes.Length)
                                w.Write(bytes)
                            End If
                            w.Write(0)
                        End If
                End Select
            Next
        Next
        w.Write(Done(TOKEN_DONEINPROC, &H11, &HC1, table.Rows.Count))
    End Sub

    ' ---- RPC requests

    ''' <summary>One parameter value after its TYPE_INFO; Nothing for NULL.</summary>
    Private Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6F
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0
                        Return Nothing
                    Case 1
                        Dim b As Byte = r.ReadByte()
                        Return If(type = &H68, CObj(b <> 0), b)
                    Case 2
                        Return r.ReadInt16()
                    Case 4
                        Return r.ReadInt32()
                    Case Else
                        If type = &H26 Then Return r.ReadInt64()
                        Dim days As Integer = r.ReadInt32()
                        Return New Date(1900, 1, 1).AddDays(days).AddMilliseconds(r.ReadUInt32() * 10.0 / 3)
                End Select
            Case &HE7, &HEF, &HA5, &HAD
                Dim maxLength As UShort = r.ReadUInt16()
                If type = &HE7 OrElse type = &HEF Then r.ReadBytes(5)
                Dim bytes() As Byte
                If maxLength = UShort.MaxValue Then
                    Dim total As ULong = r.ReadUInt64()
                    If total = ULong.MaxValue Then Return Nothing
                    Dim plp As New MemoryStream
                    Do
                        Dim chunk As Integer = r.ReadInt32()
                        If chunk = 0 Then Exit Do
                        plp.Write(r.ReadBytes(chunk), 0, chunk)
                    Loop
                    bytes = plp.ToArray()
                Else
                    Dim length As UShort = r.ReadUInt16()
                    If length = UShort.MaxValue Then Return Nothing
                    bytes = r.ReadBytes(length)
                End If
                If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(bytes)
                Return bytes
            Case &H22
                r.ReadInt32()
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return Nothing
                Return r.ReadBytes(length)
            Case Else
                Throw New ProcedureError(8016, "Parameter type 0x" + type.ToString("X2") + " is not served.")
        End Select
    End Function

    Private Function RunProcedure(ByVal message() As Byte) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        Dim name As String = ""
        Dim ms As New MemoryStream
        Dim w As New BinaryWriter(ms)
        Try
            r.BaseStream.Position = r.ReadUInt32()
            name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadUInt16() * 2))
            r.ReadUInt16()
            Dim p As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            While r.BaseStream.Position < r.BaseStream.Length
                Dim paramName As String = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2)).TrimStart("@"c)
                Dim status As Byte = r.ReadByte()
                Dim value As Object = ReadValue(r)
                ' A parameter sent as its default value is null.
                p(paramName) = If((status And 2) <> 0 OrElse value Is Nothing, DBNull.Value, value)
            End While
            Dim result As DataTable = Nothing
            Dim returnValue As Integer
            SyncLock m_Rows
                returnValue = RunProcedure(name, p, result)
                If result Is Nothing Then m_Rows.WriteXml(m_sDataFile, XmlWriteMode.WriteSchema)
            End SyncLock
            If result IsNot Nothing Then WriteResultSet(w, result)
            w.Write(CByte(&H79))
            w.Write(returnValue)
            w.Write(Done(TOKEN_DONEPROC, 0, &HE0, 0))
        Catch ex As Exception
            w.Write(ErrorTokens(If(TypeOf ex Is ProcedureError, CType(ex, ProcedureError).Number, 50000), 16, ex.Message, name, TOKEN_DONEPROC))
        End Try
        Return ms.ToArray()
    End Function

    ' ---- The procedures

    Private Function Live() As IEnumerable(Of DataRow)
        Return m_Rows.Rows.Cast(Of DataRow)().Where(Function(row) Not CBool(row("Removed")))
    End Function

    Private Function Faces(ByVal row As DataRow) As List(Of DataRow)
        Return Live().Where(Function(face) Not IsDBNull(face("Parent_id")) AndAlso CInt(face("Parent_id")) = CInt(row("ID"))).ToList()
    End Function

    Private Function NewRow(ByVal p As Dictionary(Of String, Object)) As DataRow
        Dim row As DataRow = m_Rows.NewRow()
        row("ID") = If(m_Rows.Rows.Count = 0, 1, m_Rows.Rows.Cast(Of DataRow)().Max(Function(r) CInt(r("ID"))) + 1)
        row("IdentifierNo") = p("IdentifierNo")
        row("ID_no") = If(p.ContainsKey("ID_no"), p("ID_no"), DBNull.Value)
        row("DateScanned") = If(p.ContainsKey("DateScanned"), p("DateScanned"), Now)
        row("IsLinked") = If(p.ContainsKey("IsLinked"), p("IsLinked"), DBNull.Value)
        row("MemberNo") = If(p.ContainsKey("MemberNo"), p("MemberNo"), DBNull.Value)
        row("Removed") = False
        m_Rows.Rows.Add(row)
        Return row
    End Function

    ''' <summary>A document-system row is kept, marked removed; any other row goes. Returns 1.</summary>
    Private Function Drop(ByVal row As DataRow) As Integer
        If IsDBNull(row("RemoteID")) OrElse CStr(row("RemoteID")) = "" Then
            m_Rows.Rows.Remove(row)
        Else
            row("Removed") = True
        End If
        Return 1
    End Function

    ''' <summary>The values an update gives; the picture only when it changed or the row has none; a cropped face given replaces the row's.</summary>
    Private Function Update(ByVal row As DataRow, ByVal p As Dictionary(Of String, Object), ByVal croppedRemoteID As Object) As Integer
        For Each column As String In {"IdentifierNo", "ID_no", "IsLinked", "MemberNo"}
            row(column) = p(column)
        Next
        If IsDBNull(row("ID_pic")) OrElse CBool(p("IDImageChanged")) Then row("ID_pic") = p("ID_pic")
        If Not IsDBNull(p("Crop_id_pic")) Then
            For Each face As DataRow In Faces(row)
                Drop(face)
            Next
            AddFace(row, p, croppedRemoteID)
        End If
        Return CInt(row("ID"))
    End Function

    ''' <summary>A cropped face row: the picture Crop_id_pic, cut from the row given.</summary>
    Private Sub AddFace(ByVal row As DataRow, ByVal p As Dictionary(Of String, Object), ByVal remoteID As Object)
        Dim face As DataRow = NewRow(p)
        face("ID_pic") = p("Crop_id_pic")
        face("Parent_id") = row("ID")
        face("RemoteID") = remoteID
    End Sub

    Private Function MemberNo(ByVal row As DataRow) As String
        Return If(IsDBNull(row("MemberNo")), "", CStr(row("MemberNo")).Trim())
    End Function

    Private Function RunProcedure(ByVal name As String, ByVal p As Dictionary(Of String, Object), ByRef result As DataTable) As Integer
        Select Case name
            Case "SelectMemberIdImages"
                Dim identifierNo As String = CStr(p("IdentifierNo"))
                Dim memberNumber As String = If(IsDBNull(p("MemberNo")), "", CStr(p("MemberNo")).Trim())
                Dim rows As List(Of DataRow) = Live().Where(Function(row) CStr(row("IdentifierNo")) = identifierNo).ToList()
                ' With more than 2 rows under different member numbers, the member number decides.
                Dim members As List(Of String) = rows.Select(Function(row) MemberNo(row)).Where(Function(m) m <> "").Distinct().ToList()
                If rows.Count > 2 AndAlso members.Count > 1 Then
                    If memberNumber = "" Then Throw New ProcedureError(50000, "The images of this IdentifierNo belong to different member numbers: the MemberNo is needed.")
                    rows = rows.Where(Function(row) MemberNo(row) = "" OrElse MemberNo(row) = memberNumber).ToList()
                End If
                result = m_Rows.Clone()
                For Each row As DataRow In rows
                    result.ImportRow(row)
                Next
                Return 0
            Case "InsertMemberIdImage"
                Dim row As DataRow = NewRow(p)
                row("ID_pic") = p("ID_pic")
                If Not IsDBNull(p("Crop_id_pic")) Then AddFace(row, p, DBNull.Value)
                Return CInt(row("ID"))
            Case "UpdateMemberIdImageByRemoteID"
                Dim row As DataRow = Live().FirstOrDefault(Function(r) IsDBNull(r("Parent_id")) AndAlso r("RemoteID").Equals(p("RemoteID")))
                If row Is Nothing Then
                    row = NewRow(p)
                    row("RemoteID") = p("RemoteID")
                End If
                Return Update(row, p, p("CroppedRemoteID"))
            Case "UpdateMemberIdImageByID"
                Dim row As DataRow = Live().FirstOrDefault(Function(r) r("ID").Equals(p("ID")))
                If row Is Nothing Then Return 0
                Return Update(row, p, DBNull.Value)
            Case "RemoveMemberIdImage"
                Dim bClearCrop As Boolean = p.ContainsKey("ClearCrop") AndAlso Not IsDBNull(p("ClearCrop")) AndAlso CBool(p("ClearCrop"))
                Dim row As DataRow
                If Not IsDBNull(p("ID")) Then
                    row = Live().FirstOrDefault(Function(r) r("ID").Equals(p("ID")))
                Else
                    row = Live().FirstOrDefault(Function(r) r("RemoteID").Equals(p("RemoteID")))
                End If
                If row Is Nothing Then
                    If bClearCrop OrElse IsDBNull(p("RemoteID")) OrElse CStr(p("RemoteID")) = "" Then Return 0
                    ' A document-system image with no local row gets one, marked removed, to keep it away.
                    row = NewRow(p)
                    row("RemoteID") = p("RemoteID")
                    row("Removed") = True
                    Return 1
                End If
                Dim count As Integer = Faces(row).Sum(Function(face) Drop(face))
                If Not bClearCrop Then count += Drop(row)
                Return count
            Case "IsMemberIDImageRemoved"
                Return If(m_Rows.Rows.Cast(Of DataRow)().Any(Function(r) CBool(r("Removed")) AndAlso r("RemoteID").Equals(p("RemoteID"))), 1, 0)
            Case Else
                Throw New ProcedureError(2812, "Could not find stored procedure '" + name + "'.")
        End Select
    End Function
End Module
