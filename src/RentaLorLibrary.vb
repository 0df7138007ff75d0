' Opens a scan window for one identifier and fills it with images from two sources: rows passed in
' by the caller (the R7 table, keyed by DMSDocID) and rows the form's database wrapper loads
' locally (keyed by ID and RemoteID). ShowScanIDWindow first validates the passed rows with
' CheckR7Data. It then has CreateListOfImages merge both sources into one table, whose first row
' is a cropped image when one is found, followed by its parent and then the remaining images. A
' Collection of local IDs, checked through IsAdded, keeps a local row from being listed twice
' across CreateListOfImages, InsertCroppedFromLocalDB and AddIDFromLocalDataset. All logging goes
' through WriteToLog to the file named by My.Settings.ErrorLogFileName, and ProcessError adds a
' message box only while the shared m_bMessagesShow flag is on.
Option Explicit On

Public Class RentaLorLibrary
    ''' <summary>
    ''' These are the column names read from the caller's R7 table; a missing column makes the row
    ''' indexer throw, which ends in the Catch of ShowScanIDWindow.
    ''' </summary>
    Private Const FLD_R7_IMAGE = "Image"
    Private Const FLD_R7_MEMBER_NO = "MemberNo"
    Public Const FLD_R7_ISCROPPED = "IsCropped"
    Private Const FLD_R7_DMSDOCID = "DMSDocID"
    Public Const FLD_R7_CDPXMLFILENAME = "CDPXMLFilename"
    Private Const FLD_R7_ISLINKED = "IsLinkedToSSN"


    'local DB fields
    Public Const FLD_LOCAL_ID = "ID"
    Public Const FLD_LOCAL_IDENTIFIER_NO = "IdentifierNo"
    Public Const FLD_LOCAL_ID_NO = "ID_no"
    Public Const FLD_LOCAL_ID_PIC = "ID_pic"
    Public Const FLD_LOCAL_PARENT_ID = "Parent_id"
    Public Const FLD_LOCAL_DATESEND = "DateSend"
    Public Const FLD_LOCAL_DATECONFIRM = "DateConfirm"
    Public Const FLD_LOCAL_REMOTEID = "RemoteID"
    Public Const FLD_LOCAL_RESENDCOUNT = "ResendCount"
    Public Const FLD_LOCAL_DATESCANNED = "DateScanned"
    Public Const FLD_LOCAL_ISLINKED = "IsLinked"
    Public Const FLD_LOCAL_REMOVED = "Removed"
    Public Const FLD_LOCAL_MEMBER_NO = "MemberNo"
    Public Const FLD_LOCAL_EXTERNAL2 = "External#2" 'field will be used for store search parameters from import request


    ''' <summary>
    ''' Shared switch for WriteToLog; when False nothing is written to the log file, though
    ''' ProcessError can still show its message box.
    ''' </summary>
    Public Shared g_bLogged As Boolean = True
    ''' <summary>
    ''' Shared across all instances of the class, so clearing it in one ShowScanIDWindow call
    ''' silences ProcessError boxes for every caller until the Finally restores it.
    ''' </summary>
    Private Shared m_bMessagesShow As Boolean = True

    Public Sub ShowScanIDWindow(ByVal sIdentifierNo As String, ByVal ImagesTable As DataTable)

        Dim sState As String = ""
        Dim frmScanID As RentaLor = Nothing

        Try

            ' When FindWindow reports a running instance, focus is passed on with SetRentaLorFocus
            ' and no data is checked or loaded.
            If FindWindow.InstanceRunning() Then
                'activate present window
                FindWindow.SetRentaLorFocus()
                Exit Sub

            End If

            ' Message boxes are held back while the window is being built, so setup errors are
            ' only logged; the Finally block turns them back on.
            m_bMessagesShow = False
            frmScanID = New RentaLor

            frmScanID.Visible = False

            ' sState holds the step reached so far and is appended to the location given to
            ' ProcessError if anything below throws; CheckR7Data also writes its last step into it
            ' through ByRef.
            sState = "IdentifierNo is " + sIdentifierNo.ToString
            WriteToLog("RentaLorLibrary::RentaLorLibrary", sState)

            Dim MemberNo As String = ""
            ' CheckR7Data also fills MemberNo with the first non-null MemberNo of the rows; on a
            ' False result the form is disposed and set to Nothing so the Finally block leaves it
            ' alone.
            If Not CheckR7Data(sIdentifierNo, ImagesTable, sState, MemberNo) Then
                frmScanID.Dispose()
                frmScanID = Nothing
                ' No window opened, so the next call may open one.
                FindWindow.CloseContext(FindWindow.DATA_SLOT_NAME)
                Exit Sub
            End If

            frmScanID.Show()
            frmScanID.tbSSNNmbr.Text = sIdentifierNo

            ' ImagesTable is replaced by the merged table, and MemberNo is passed ByRef, so it may
            ' be filled from the local rows when the passed rows had none, before SetMemberNo uses
            ' it.
            ImagesTable = CreateListOfImages(frmScanID, ImagesTable, sIdentifierNo, MemberNo)


            'set flag that external call
            frmScanID.ExternalCall = True

            sState = "Set MemberNo to " + MemberNo
            WriteToLog("RentaLorLibrary::RentaLorLibrary", sState)
            frmScanID.SetMemberNo(MemberNo)

            sState = "Set IdentifierNo."
            WriteToLog("RentaLorLibrary::RentaLorLibrary", sState)

            ' The merged table is new and belongs to no DataSet yet, so it can be added here;
            ' DataSet.Tables.Add throws for a table that already belongs to another DataSet.
            Dim ds As New DataSet
            ds.Tables.Add(ImagesTable)
            'set images for current IdentifierNo 
            frmScanID.SetIdentifierNo(sIdentifierNo, ds)

            ' Index 0 is the first merged row, which is the cropped image whenever
            ' CreateListOfImages placed one at the top.
            frmScanID.SetActiveImage(0)

        Catch exc As Exception
            ' sState is appended directly to the location text, so the log shows the last step
            ' reached before the failure.
            ProcessError("RentaLorLibrary::RentaLorLibrary" + sState, exc)
        Finally
            m_bMessagesShow = True

            ' frmScanID is Nothing only when it was never created or CheckR7Data rejected the
            ' data; otherwise the form is made visible even after an exception was caught.
            If Not frmScanID Is Nothing Then
                frmScanID.Visible = True
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Returns False for an empty identifier, a Nothing table, or any row whose Image field is
    ''' neither null nor a decodable byte array. A table with no rows is reported through
    ''' ProcessError but does not change the result by itself. Differing MemberNo values across rows
    ''' are reported too, yet the result stays True and the first value is kept.
    ''' sAdditionalDescriptionError ends up holding the text of the last step, which the caller puts
    ''' into its error location.
    ''' </summary>
    Private Function CheckR7Data(ByVal sIdentifierNo As String, ByRef ImagesTable As DataTable, ByRef sAdditionalDescriptionError As String, ByRef sMemberNo As String) As Boolean
        Dim byte_array() As Byte
        Dim img As Image = Nothing
        Dim iStep As Integer = 1
        Dim bReturn As Boolean = True

        If sIdentifierNo = "" Then
            ProcessError("RentaLorLibrary::CheckRows", New Exception("IdentifierNo is empty."))
            bReturn = False
        Else
            WriteToLog("RentaLorLibrary::CheckRows", "IdentifierNo is '" + sIdentifierNo + "'")

        End If

        If IsNothing(ImagesTable) Then
            ProcessError("RentaLorLibrary::CheckRows", New Exception("Datatable is nothing"))
            bReturn = False
        Else
            WriteToLog("RentaLorLibrary::CheckRows", "Datatable '" + ImagesTable.TableName.ToString + "' is not nothing.")

        End If

        If Not IsNothing(ImagesTable) AndAlso ImagesTable.Rows.Count < 1 Then
            ProcessError("RentaLorLibrary::CheckRows", New Exception("Dataset is empty."))

        ElseIf Not IsNothing(ImagesTable) Then
            WriteToLog("RentaLorLibrary::CheckRows", "Rows count eq " + ImagesTable.Rows.Count.ToString + ".")
        End If


        If Not IsNothing(ImagesTable) Then

            If ImagesTable.Rows.Count <> 0 Then

                Dim drLine As DataRow

                sAdditionalDescriptionError = "Get Datarow."
                WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                For Each drLine In ImagesTable.Rows
                    sAdditionalDescriptionError = "Got row " + iStep.ToString + "."
                    WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                    If Not drLine(FLD_R7_MEMBER_NO).Equals(DBNull.Value) Then

                        sAdditionalDescriptionError = "MemberNo is '" + drLine(FLD_R7_MEMBER_NO).ToString + "'."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)
                        ' sMemberNo comes in empty from ShowScanIDWindow, so the first non-null
                        ' MemberNo wins; for example, rows with "A", null and "B" give "A" and one
                        ' reported error for "B".
                        If sMemberNo = "" Then
                            sMemberNo = CStr(drLine(FLD_R7_MEMBER_NO))
                        Else
                            If sMemberNo <> CStr(drLine(FLD_R7_MEMBER_NO)) Then
                                sAdditionalDescriptionError = "The MemberNo varies for different lines."
                                ProcessError("RentaLorLibrary::CheckRows", New Exception(sAdditionalDescriptionError + " MemberNo:" + CStr(drLine(FLD_R7_MEMBER_NO))))
                            End If
                        End If


                    Else

                        sAdditionalDescriptionError = "MemberNo is null."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                    End If

                    If Not drLine(FLD_R7_DMSDOCID).Equals(DBNull.Value) Then

                        sAdditionalDescriptionError = "DMSDocID is '" + drLine(FLD_R7_DMSDOCID).ToString + "'."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)


                    Else

                        sAdditionalDescriptionError = "DMSDocID is null."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                    End If

                    If Not drLine(FLD_R7_CDPXMLFILENAME).Equals(DBNull.Value) Then

                        sAdditionalDescriptionError = "CDPXMLFilename is '" + drLine(FLD_R7_CDPXMLFILENAME).ToString + "'."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)


                    Else

                        sAdditionalDescriptionError = "CDPXMLFilename is null."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                    End If

                    If Not drLine(FLD_R7_ISCROPPED).Equals(DBNull.Value) Then

                        sAdditionalDescriptionError = "IsCropped is '" + drLine(FLD_R7_ISCROPPED).ToString + "'."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)


                    Else

                        sAdditionalDescriptionError = "IsCropped is null."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                    End If

                    If Not drLine(FLD_R7_ISLINKED).Equals(DBNull.Value) Then

                        sAdditionalDescriptionError = "IsLinkedToSSN is '" + drLine(FLD_R7_ISLINKED).ToString + "'."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)


                    Else

                        sAdditionalDescriptionError = "IsLinkedToSSN is null."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)

                    End If

                    ' A byte array is only test-decoded to confirm it holds an image; the decoded
                    ' Image is disposed at once and the bytes stay in the row for
                    ' CreateListOfImages.
                    If TypeOf (drLine(FLD_R7_IMAGE)) Is Byte() Then
                        byte_array = CType(drLine(FLD_R7_IMAGE), Byte())

                        sAdditionalDescriptionError = "Copy byte array to memorystream " + iStep.ToString + "."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)
                        Dim ms As New IO.MemoryStream(byte_array)

                        Try

                            sAdditionalDescriptionError = "Copy memorystream to Image " + iStep.ToString + "."
                            WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)
                            ' Image.FromStream throws for bytes it cannot read as an image, which
                            ' lands in the Catch below.
                            img = Image.FromStream(ms)
                            img.Dispose()
                            ms.Dispose()


                        Catch exc As Exception
                            ProcessError("RentaLorLibrary::CheckRows", New Exception("Byte array is not image." + sAdditionalDescriptionError + " " + exc.Message))

                            ' The dump file goes into the folder of the error log, and its name
                            ' combines the row number with the current date and time parts.
                            Dim sDatFile As String = IO.Directory.GetParent(My.Settings.ErrorLogFileName).FullName + "\" + "RentaLor" + iStep.ToString + "_" + Now.Year.ToString() + Now.Month.ToString() + Now.Day.ToString() + Now.Hour.ToString() + Now.Minute.ToString() & Now.Second.ToString() & Now.Millisecond.ToString() & ".dat"
                            ' FileMode.CreateNew throws if a file of that name already exists;
                            ' such an exception raised inside this Catch leaves CheckR7Data and
                            ' reaches the Catch in ShowScanIDWindow.
                            Dim MyFile As New IO.FileStream(sDatFile, IO.FileMode.CreateNew)
                            MyFile.Write(byte_array, 0, byte_array.Length)

                            MyFile.Close()
                            MyFile.Dispose()
                            ProcessError("RentaLorLibrary::CheckRows", New Exception("Byte array was saved to " + sDatFile))
                            bReturn = False
                        Finally

                            ' The Finally runs on both paths, so the stream and image are released
                            ' also when decoding failed.
                            ms.Dispose()
                            If Not img Is Nothing Then
                                img.Dispose()
                            End If

                        End Try

                    ElseIf drLine(FLD_R7_IMAGE) Is Nothing Or drLine(FLD_R7_IMAGE).Equals(DBNull.Value) Then
                        ' Both Nothing and DBNull count as an empty Image field, which is logged
                        ' but does not fail the check.
                        sAdditionalDescriptionError = "Image field is NULL."
                        WriteToLog("RentaLorLibrary::CheckRows", sAdditionalDescriptionError)
                    Else

                        ' Any other value type fails the check, and its text is written to a dump
                        ' file beside the error log.
                        sAdditionalDescriptionError = "Image field is not of byte array class."
                        ProcessError("RentaLorLibrary::CheckRows", New Exception(sAdditionalDescriptionError))
                        Dim sDatFile As String = IO.Directory.GetParent(My.Settings.ErrorLogFileName).FullName + "\" + "RentaLor" + iStep.ToString + "_" + Now.Year.ToString() & Now.Month.ToString() & Now.Day.ToString() & Now.Hour.ToString() & Now.Minute.ToString() & Now.Second.ToString() & Now.Millisecond.ToString() & ".dat"
                        sAdditionalDescriptionError = "Write Image field to dat file. File name is:'" + sDatFile + "'"
                        ProcessError("RentaLorLibrary::CheckRows", New Exception(sAdditionalDescriptionError))

                        ' The field is no byte array, so its text is what is dumped.
                        My.Computer.FileSystem.WriteAllBytes(sDatFile, Text.Encoding.UTF8.GetBytes(drLine(FLD_R7_IMAGE).ToString), True)
                        bReturn = False
                    End If


                    iStep = iStep + 1
                Next

            End If

        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Builds the merged image table from the local rows loaded for the form's HashedSSN and
    ''' sMemberNo. Only the first passed row can be handled as the cropped image; when it is
    ''' cropped, it or its local counterpart goes first, followed by a parent. Other passed rows are
    ''' taken from the local table when a local row has RemoteID equal to their DMSDocID. Otherwise
    ''' the passed row itself is used, unless it was removed, has no DMSDocID, or is found locally
    ''' through its file name. Remaining local rows are appended by AddIDFromLocalDataset.
    ''' </summary>
    Friend Shared Function CreateListOfImages(ByRef frmScanID As RentaLor, ByRef ImagesTable As DataTable, ByVal sIdentifierNo As String, ByRef sMemberNo As String) As DataTable
        Dim dtSorted As New DataTable
        ' Turns True once a local cropped row has been inserted through InsertCroppedFromLocalDB,
        ' so later steps do not insert another pair.
        Dim bParentIDSelected As Boolean = False
        Dim iSteps As Integer = 1
        Dim sState As String = ""
        ' Keys are local IDs as text and values are MemberNo; IsAdded looks up the keys so that no
        ' local row enters dtSorted twice.
        Dim colLocalIDAdded As New Collection
        Dim dsImagesFromLocalDB As DataSet
        ' Set when the passed cropped image itself was listed, which also stops a local cropped
        ' pair from being inserted later in the loop.
        Dim bR7CroppedAdded As Boolean = False

        dsImagesFromLocalDB = frmScanID.DatabaseWrapper.LoadImages(frmScanID.HashedSSN, sMemberNo)

        'Prepare datatable for images
        With dtSorted.Columns

            ' The columns are added without a type except ID_pic, so they are String columns and
            ' values such as IDs and dates are stored as text. The last column receives "1" for
            ' the cropped row and "0" for every other row.
            .Add(FLD_LOCAL_ID)
            .Add(FLD_LOCAL_IDENTIFIER_NO)
            .Add(FLD_LOCAL_ID_NO)
            .Add(FLD_LOCAL_ID_PIC, GetType(Byte()))

            .Add(FLD_LOCAL_PARENT_ID)
            .Add(FLD_LOCAL_DATESEND)
            .Add(FLD_LOCAL_DATECONFIRM)

            .Add(FLD_LOCAL_REMOTEID)

            .Add(FLD_LOCAL_RESENDCOUNT)
            .Add(FLD_LOCAL_DATESCANNED)
            .Add(FLD_LOCAL_ISLINKED)
            .Add(FLD_LOCAL_REMOVED)
            .Add(FLD_LOCAL_MEMBER_NO)
            .Add(FLD_LOCAL_EXTERNAL2)


            .Add(FLD_R7_CDPXMLFILENAME)
            .Add(FLD_R7_ISCROPPED)
        End With

     
        If Not ImagesTable Is Nothing Then
            For Each drR7 As DataRow In ImagesTable.Rows


                ' iSteps = 1 limits cropped handling to the first passed row, and a cropped row in
                ' any later position goes through the Else branch as an ordinary image. IsDBNull
                ' is checked before CBool, because CBool throws on a null value.
                If iSteps = 1 AndAlso Not IsNothing(drR7(FLD_R7_ISCROPPED)) AndAlso Not IsDBNull(drR7(FLD_R7_ISCROPPED)) AndAlso CBool(drR7(FLD_R7_ISCROPPED)) Then
                    ' The filter text puts DMSDocID inside single quotes and matches it against
                    ' the local RemoteID column.
                    If dsImagesFromLocalDB.Tables(0).Select("RemoteID='" + drR7(FLD_R7_DMSDOCID).ToString + "'").Length = 0 Then
                        'if cropped image not exists in local DB add it at first row

                        If frmScanID.IsMemberIDImageRemoved(drR7(FLD_R7_DMSDOCID).ToString) Then
                            sState = "Cropped Image " + drR7(FLD_R7_DMSDOCID).ToString + " was removed from local database."
                            WriteToLog("RentaLorLibrary::SortImages", sState)

                            'Get ParentID from local DB
                            If dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL").Length > 0 Then
                                Dim drLocal As DataRow = dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL")(0)
                                bParentIDSelected = InsertCroppedFromLocalDB(drLocal, dtSorted, dsImagesFromLocalDB, colLocalIDAdded)

                            End If

                        Else
                            'Get ParentID from local DB
                            If dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL").Length > 0 Then
                                Dim drLocal As DataRow = dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL")(0)
                                bParentIDSelected = InsertCroppedFromLocalDB(drLocal, dtSorted, dsImagesFromLocalDB, colLocalIDAdded)

                            End If
                            ' Without a local cropped pair, the passed cropped row is listed
                            ' itself: it has no local ID, RemoteID takes its DMSDocID, and
                            ' IsLinked becomes "1" for "TRUE" in any case or for "1", otherwise
                            ' "0".
                            If Not bParentIDSelected Then


                                sState = "Cropped image was added from R7 dataset."
                                WriteToLog("RentaLorLibrary::SortImages", sState)

                                With dtSorted.Rows
                                    ' drR7(FLD_LOCAL_MEMBER_NO) reads the column "MemberNo", which
                                    ' is the same name as FLD_R7_MEMBER_NO.
                                    .Add(DBNull.Value, sIdentifierNo, DBNull.Value, drR7(FLD_R7_IMAGE), DBNull.Value, DBNull.Value, DBNull.Value, drR7(FLD_R7_DMSDOCID), DBNull.Value, DBNull.Value, IIf(UCase(drR7(FLD_R7_ISLINKED).ToString) = "TRUE" Or drR7(FLD_R7_ISLINKED).ToString = "1", "1", "0"), DBNull.Value, drR7(FLD_LOCAL_MEMBER_NO), DBNull.Value, drR7(FLD_R7_CDPXMLFILENAME), "1")
                                End With
                                bR7CroppedAdded = True

                            End If
                        End If


                    Else

                        ' Here the passed cropped image already has a local row whose RemoteID
                        ' equals its DMSDocID.
                        Dim drLocal As DataRow = dsImagesFromLocalDB.Tables(0).Select("RemoteID='" + drR7(FLD_R7_DMSDOCID).ToString + "'")(0)
                        ' A null Parent_id means this local row is not itself a cropped image, so
                        ' a local cropped pair is placed first and this row follows it.
                        If dsImagesFromLocalDB.Tables(0).Select("RemoteID='" + drR7(FLD_R7_DMSDOCID).ToString + "'")(0)(FLD_LOCAL_PARENT_ID).Equals(DBNull.Value) Then
                            sState = "Cropped image with DMSDocID =" & CStr(drR7(FLD_R7_DMSDOCID)) & " exists as ID in local database. It was displayed as ID."
                            WriteToLog("RentaLorLibrary::SortImages", sState)

                            'Get ParentID from local DB
                            If dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL").Length > 0 Then
                                Dim drParentLocal As DataRow = dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL")(0)
                                bParentIDSelected = InsertCroppedFromLocalDB(drParentLocal, dtSorted, dsImagesFromLocalDB, colLocalIDAdded)

                            End If
                            ' The local cropped pair may already hold this original.
                            If Not IsAdded(drLocal(FLD_LOCAL_ID).ToString, colLocalIDAdded) Then
                                With dtSorted.Rows
                                    .Add(drLocal(FLD_LOCAL_ID), drLocal(FLD_LOCAL_IDENTIFIER_NO), drLocal(FLD_LOCAL_ID_NO), drLocal(FLD_LOCAL_ID_PIC), drLocal(FLD_LOCAL_PARENT_ID), drLocal(FLD_LOCAL_DATESEND), drLocal(FLD_LOCAL_DATECONFIRM), drLocal(FLD_LOCAL_REMOTEID), drLocal(FLD_LOCAL_RESENDCOUNT), drLocal(FLD_LOCAL_DATESCANNED), drLocal(FLD_LOCAL_ISLINKED), drLocal(FLD_LOCAL_REMOVED), drLocal(FLD_LOCAL_MEMBER_NO), drLocal(FLD_LOCAL_EXTERNAL2), "", "0")
                                End With
                                ' Registering the local ID here lets AddIDFromLocalDataset skip
                                ' this row at the end.
                                colLocalIDAdded.Add(drLocal(FLD_LOCAL_MEMBER_NO).ToString, drLocal(FLD_LOCAL_ID).ToString)
                            End If
                        Else
                            ' The local row has a Parent_id, so it is treated as the cropped
                            ' image, and the row it points to follows it.
                            sState = "Cropped Image and Parent ID will be selected from local database."
                            WriteToLog("RentaLorLibrary::SortImages", sState)

                            bParentIDSelected = InsertCroppedFromLocalDB(drLocal, dtSorted, dsImagesFromLocalDB, colLocalIDAdded)


                        End If

                    End If

                Else
                    sState = "Add image " + drR7(FLD_R7_DMSDOCID).ToString + ". Row number:" + iSteps.ToString + "."
                    WriteToLog("RentaLorLibrary::SortImages", sState)

                    ' This runs for the first ordinary row when no cropped image has been listed
                    ' yet, so a local cropped pair still lands above every ordinary image. For
                    ' example, if the first passed row is not cropped and the local table has row
                    ' 12 with Parent_id 7, rows 12 and 7 come first.
                    If Not bParentIDSelected And Not bR7CroppedAdded And dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL").Length > 0 Then
                        Dim drLocal As DataRow = dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL")(0)
                        bParentIDSelected = InsertCroppedFromLocalDB(drLocal, dtSorted, dsImagesFromLocalDB, colLocalIDAdded)
                    End If

                    If dsImagesFromLocalDB.Tables(0).Select("RemoteID='" + drR7(FLD_R7_DMSDOCID).ToString + "'").Length = 0 Then


                        If Not frmScanID.IsMemberIDImageRemoved(drR7(FLD_R7_DMSDOCID).ToString) Then
                            ' A passed row with an empty DMSDocID is left out and only logged.
                            If drR7(FLD_R7_DMSDOCID).ToString <> "" Then

                          
                                ' When CDPXMLFilename points to a local ID that exists, the passed
                                ' row is not listed here; AddIDFromLocalDataset adds the local row
                                ' at the end instead.
                                If Not IsExistInLocalDataset(dsImagesFromLocalDB, drR7(FLD_R7_CDPXMLFILENAME).ToString) Then
                                    With dtSorted.Rows
                                        .Add(DBNull.Value, sIdentifierNo, DBNull.Value, drR7(FLD_R7_IMAGE), DBNull.Value, DBNull.Value, DBNull.Value, drR7(FLD_R7_DMSDOCID), DBNull.Value, DBNull.Value, IIf(UCase(drR7(FLD_R7_ISLINKED).ToString) = "TRUE" Or drR7(FLD_R7_ISLINKED).ToString = "1", "1", "0"), DBNull.Value, drR7(FLD_LOCAL_MEMBER_NO), DBNull.Value, drR7(FLD_R7_CDPXMLFILENAME), "0")
                                    End With
                                    sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " was added from R7 dataset."
                                    WriteToLog("RentaLorLibrary::SortImages", sState)

                                Else
                                    sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " will be added from local database."
                                    WriteToLog("RentaLorLibrary::SortImages", sState)
                                End If


                            Else
                                sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " was not added from R7 dataset. DMSDocID is empty."
                                WriteToLog("RentaLorLibrary::SortImages", sState)
                            End If
                        Else
                            sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " was removed from local database."
                            WriteToLog("RentaLorLibrary::SortImages", sState)
                        End If
                    Else
                        ' The local row with this RemoteID takes the place of the passed row, and
                        ' IsAdded keeps it from repeating when a cropped pair already listed it.
                        Dim drLocal As DataRow = dsImagesFromLocalDB.Tables(0).Select("RemoteID='" + drR7(FLD_R7_DMSDOCID).ToString + "'")(0)


                        sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " will be added from local database."
                        WriteToLog("RentaLorLibrary::SortImages", sState)

                        If Not IsAdded(drLocal(FLD_LOCAL_ID).ToString, colLocalIDAdded) Then
                            With dtSorted.Rows
                                .Add(drLocal(FLD_LOCAL_ID), drLocal(FLD_LOCAL_IDENTIFIER_NO), drLocal(FLD_LOCAL_ID_NO), drLocal(FLD_LOCAL_ID_PIC), drLocal(FLD_LOCAL_PARENT_ID), drLocal(FLD_LOCAL_DATESEND), drLocal(FLD_LOCAL_DATECONFIRM), drLocal(FLD_LOCAL_REMOTEID), drLocal(FLD_LOCAL_RESENDCOUNT), drLocal(FLD_LOCAL_DATESCANNED), drLocal(FLD_LOCAL_ISLINKED), drLocal(FLD_LOCAL_REMOVED), drLocal(FLD_LOCAL_MEMBER_NO), drLocal(FLD_LOCAL_EXTERNAL2), "", "0")
                            End With
                            colLocalIDAdded.Add(drLocal(FLD_LOCAL_MEMBER_NO).ToString, drLocal(FLD_LOCAL_ID).ToString)
                            sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " has been added from local database."
                            WriteToLog("RentaLorLibrary::SortImages", sState)

                        Else
                            sState = "Image " + drR7(FLD_R7_DMSDOCID).ToString + " was added earlier."
                            WriteToLog("RentaLorLibrary::SortImages", sState)
                        End If

                    End If
                End If

                iSteps = iSteps + 1
            Next

        End If

        ' Local rows not yet listed are appended; bParentIDSelected tells it whether a cropped
        ' pair still has to go in first.
        AddIDFromLocalDataset(colLocalIDAdded, dsImagesFromLocalDB, dtSorted, bParentIDSelected, sMemberNo)
        Return dtSorted

    End Function

    ''' <summary>
    ''' Reads a local ID from a file name: the part before the first dot is split on underscores,
    ''' and the fifth piece must be numeric. For example, "a_b_c_d_17.xml" gives "17", and the
    ''' result is True only if the local table has a row with ID=17. A name without a dot, with
    ''' fewer than five pieces, or with a non-numeric fifth piece gives False.
    ''' </summary>
    Friend Shared Function IsExistInLocalDataset(ByRef dsImagesFromLocalDB As DataSet, ByVal sFileName As String) As Boolean
        Dim arr() As String
        arr = Split(sFileName, ".")
        If UBound(arr) < 1 Then
            Return False
        End If

        arr = Split(arr(0), "_")
        If UBound(arr) < 4 Then
            Return False
        End If

        If IsNumeric(arr(4)) Then
            Dim iID As Integer = CInt(arr(4))
            If dsImagesFromLocalDB.Tables(0).Select("ID=" + iID.ToString).Length = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False

        End If
    End Function

    ''' <summary>
    ''' Collection.Item throws when the key is absent, so the caught exception is what yields False;
    ''' the keys are local IDs as text.
    ''' </summary>
    Friend Shared Function IsAdded(ByVal sLocalID As String, ByRef colLocalIDAdded As Collection) As Boolean
        Try
            Dim sItem As String = CStr(colLocalIDAdded.Item(sLocalID))
            Return True
        Catch exc As Exception
            Return False
        End Try


    End Function
    ''' <summary>
    ''' bParentIDSelected is ByVal, so setting it here does not reach the caller. After an optional
    ''' cropped pair, every local row whose ID is not yet a key is appended in local table order and
    ''' registered. sMemberNo is filled from the first appended row while it is still empty, and
    ''' that value flows back through CreateListOfImages to ShowScanIDWindow.
    ''' </summary>
    Friend Shared Sub AddIDFromLocalDataset(ByRef colLocalIDAdded As Collection, ByRef dsImagesFromLocalDB As DataSet, ByRef dtSorted As DataTable, ByVal bParentIDSelected As Boolean, ByRef sMemberNo As String)
        Dim drLocal As DataRow
        Dim sState As String = ""
        If Not bParentIDSelected Then

            If dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL").Length > 0 Then
                drLocal = dsImagesFromLocalDB.Tables(0).Select("Parent_id is not NULL")(0)
                bParentIDSelected = InsertCroppedFromLocalDB(drLocal, dtSorted, dsImagesFromLocalDB, colLocalIDAdded)

            End If
        End If

        For Each drLocal In dsImagesFromLocalDB.Tables(0).Rows
            If Not IsAdded(CStr(drLocal(FLD_LOCAL_ID)), colLocalIDAdded) Then
                With dtSorted.Rows
                    .Add(drLocal(FLD_LOCAL_ID), drLocal(FLD_LOCAL_IDENTIFIER_NO), drLocal(FLD_LOCAL_ID_NO), drLocal(FLD_LOCAL_ID_PIC), drLocal(FLD_LOCAL_PARENT_ID), drLocal(FLD_LOCAL_DATESEND), drLocal(FLD_LOCAL_DATECONFIRM), drLocal(FLD_LOCAL_REMOTEID), drLocal(FLD_LOCAL_RESENDCOUNT), drLocal(FLD_LOCAL_DATESCANNED), drLocal(FLD_LOCAL_ISLINKED), drLocal(FLD_LOCAL_REMOVED), drLocal(FLD_LOCAL_MEMBER_NO), drLocal(FLD_LOCAL_EXTERNAL2), "", "0")
                End With
                If Not colLocalIDAdded Is Nothing Then
                    colLocalIDAdded.Add(drLocal(FLD_LOCAL_MEMBER_NO).ToString, drLocal(FLD_LOCAL_ID).ToString) 'add to collection if has been added
                End If

                If sMemberNo = "" Then
                    sMemberNo = drLocal(FLD_LOCAL_MEMBER_NO).ToString
                End If
                sState = "Image with localID " + drLocal(FLD_LOCAL_ID).ToString + " has been added from local database."
                WriteToLog("RentaLorLibrary::SortImages", sState)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds the given local row as the cropped image (last column "1"), then adds the row whose ID
    ''' equals its Parent_id as a normal image. For example, cropped row 12 with Parent_id 7 yields
    ''' rows 12 then 7, and both IDs become keys. It returns True as soon as the cropped row is in
    ''' dtSorted, even when the parent is missing or a later step throws. Collection.Add throws on a
    ''' key already present, and that exception ends in the Catch and goes to ProcessError.
    ''' </summary>
    Friend Shared Function InsertCroppedFromLocalDB(ByRef drLocal As DataRow, ByRef dtSorted As DataTable, ByRef dsImagesFromLocalDB As DataSet, ByRef colLocalIDAdded As Collection) As Boolean
        Dim bReturn As Boolean = False
        Dim sState As String = ""
        Try
            sState = "Cropped image was added from local database."
            WriteToLog("RentaLorLibrary::InsertCroppedFromLocalDB", sState)
            With dtSorted.Rows
                .Add(drLocal(FLD_LOCAL_ID), drLocal(FLD_LOCAL_IDENTIFIER_NO), drLocal(FLD_LOCAL_ID_NO), drLocal(FLD_LOCAL_ID_PIC), drLocal(FLD_LOCAL_PARENT_ID), drLocal(FLD_LOCAL_DATESEND), drLocal(FLD_LOCAL_DATECONFIRM), drLocal(FLD_LOCAL_REMOTEID), drLocal(FLD_LOCAL_RESENDCOUNT), drLocal(FLD_LOCAL_DATESCANNED), drLocal(FLD_LOCAL_ISLINKED), drLocal(FLD_LOCAL_REMOVED), drLocal(FLD_LOCAL_MEMBER_NO), drLocal(FLD_LOCAL_EXTERNAL2), "", "1")
            End With
            bReturn = True
            colLocalIDAdded.Add(drLocal(FLD_LOCAL_MEMBER_NO).ToString, drLocal(FLD_LOCAL_ID).ToString)

            ' Every caller passes a row whose Parent_id is not null, which CInt needs; a parent ID
            ' with no matching local row is only logged.
            If dsImagesFromLocalDB.Tables(0).Select("ID=" + CInt(drLocal(FLD_LOCAL_PARENT_ID)).ToString).Length = 0 Then
                sState = "Internal local database error. Parent ID does not exist. Cropped image ID=" & CStr(drLocal(FLD_LOCAL_ID)) & ". Parent ID=" & CStr(drLocal(FLD_LOCAL_PARENT_ID))
                WriteToLog("RentaLorLibrary::InsertCroppedFromLocalDB", sState)

            Else

                drLocal = dsImagesFromLocalDB.Tables(0).Select("ID=" + CInt(drLocal(FLD_LOCAL_PARENT_ID)).ToString)(0)
                sState = "Parent ID was added from local database"
                WriteToLog("RentaLorLibrary::InsertCroppedFromLocalDB", sState)
                'Add parent image from local DB
                With dtSorted.Rows
                    .Add(drLocal(FLD_LOCAL_ID), drLocal(FLD_LOCAL_IDENTIFIER_NO), drLocal(FLD_LOCAL_ID_NO), drLocal(FLD_LOCAL_ID_PIC), drLocal(FLD_LOCAL_PARENT_ID), drLocal(FLD_LOCAL_DATESEND), drLocal(FLD_LOCAL_DATECONFIRM), drLocal(FLD_LOCAL_REMOTEID), drLocal(FLD_LOCAL_RESENDCOUNT), drLocal(FLD_LOCAL_DATESCANNED), drLocal(FLD_LOCAL_ISLINKED), drLocal(FLD_LOCAL_REMOVED), drLocal(FLD_LOCAL_MEMBER_NO), drLocal(FLD_LOCAL_EXTERNAL2), "", "0")
                End With


                colLocalIDAdded.Add(drLocal(FLD_LOCAL_MEMBER_NO).ToString, drLocal(FLD_LOCAL_ID).ToString)
            End If


        Catch exc As Exception
            ProcessError("RentaLorLibrary::InsertCroppedFromLocalDB", exc)
        End Try
        Return bReturn

    End Function

    ''' <summary>
    ''' Deletes the log file once it is larger than lLength bytes (100000 by default) and starts a
    ''' new one holding a single note line. On Error Resume Next skips any failing statement and
    ''' continues with the next one.
    ''' </summary>
    Public Shared Sub ClearLogFile(Optional ByVal lLength As Integer = 100000)
        On Error Resume Next

        With My.Computer.FileSystem
            'Delete log file if larger than lLength
            If .GetFileInfo(My.Settings.ErrorLogFileName).Length > lLength Then
                .DeleteFile(My.Settings.ErrorLogFileName, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently, FileIO.UICancelOption.ThrowException)
                'create log file
                .WriteAllText(My.Settings.ErrorLogFileName, Now.ToString + ": " + "RentaLorLibrary::ClearLogFile" + ": " + "Delete log file because his size greater than 1 Mb." + vbCrLf, True)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Appends one line in the form "time: location: description" to the log file; any write
    ''' failure is ignored, so logging never interrupts the caller.
    ''' </summary>
    Friend Shared Sub WriteToLog(ByVal sLocation As String, ByVal sDescription As String)
        Try
            If g_bLogged Then
                My.Computer.FileSystem.WriteAllText(My.Settings.ErrorLogFileName, Now.ToString + ": " + sLocation + ": " + sDescription + vbCrLf, True)
            End If
        Catch exc As Exception

        End Try


    End Sub

    ''' <summary>
    ''' The message is always passed to WriteToLog, which writes it only when g_bLogged is on; the
    ''' message box appears only while m_bMessagesShow is True, and failures of either step are
    ''' ignored.
    ''' </summary>
    Friend Shared Sub ProcessError(ByVal location As String, ByVal exc As Exception)
        Try
            WriteToLog(location, exc.Message)
            If m_bMessagesShow Then _
                MsgBox("Error: " + exc.Message, MsgBoxStyle.Critical)
        Catch exc1 As Exception
        End Try
    End Sub

End Class
