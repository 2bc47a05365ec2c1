Imports AP201.bmADODB
Imports AP201.bmBase

Partial Module bmBK3

    ''' <summary>
    ''' Picks a table group from the first two characters of the table name, each compared with its
    ''' _T text. Names in the order-taking or expense groups map to 收支. Any other name is grouped by
    ''' area number: 90 gives 外帶, 91 and above gives 外送, and anything lower gives 內用. For example,
    ''' table "A01" in area "95" gives 外送. An empty area is Val 0, so it gives 內用. If an error
    ''' occurs, the function returns Nothing.
    ''' </summary>
    Public Function SetTblGroup(psTblName As String, psAreaNo As String) As String
        On Error GoTo ErrorHandler
        Select Case LeftFS(psTblName, 2)
            Case _T("外賣", "")
                Return _T("外帶", "")

            Case _T("外帶", "")
                Return _T("外帶", "")

            Case _T("外送", "")
                Return _T("外送", "")

            Case _T("補帳", "")
                Return _T("補帳", "")

            Case _T("收訂", "")
                Return _T("收支", "")

            Case _T("收支", "")
                Return _T("收支", "")

            Case _T("支出", "")
                Return _T("收支", "")

            Case Else
                If Val(psAreaNo) = 90 Then
                    Return _T("外帶", "")

                ElseIf Val(psAreaNo) >= 91 Then
                    Return _T("外送", "")

                Else
                    Return _T("內用", "")
                End If

        End Select


ExitProc:
        On Error Resume Next
        Exit Function

ErrorHandler:
        ErrorProc("SetTblGroup")
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Loads one PO text file into the database. The file name gives the order number and store ID,
    ''' which are returned ByRef. Only names starting with "PO" are loaded. An order already in PO_H
    ''' is skipped unless pbOverWrite is set. The file body holds TABLECSV sections, each followed
    ''' by a header line and data lines, and every data line becomes one INSERT.
    ''' </summary>
    Public Function LoadPOFile(pvDir As String, pvFileName As String, ByRef pvStoreID As String, ByRef pvOrderNo As String _
                               , Optional pbOverWrite As Boolean = False) As Boolean
        On Error GoTo ErrorHandler

        Dim vbTableExists As Boolean
        Dim vbLoaded As Boolean = False

        Dim vrOrder As FitsRS
        Dim vsMsg As String

        Dim vsFullFileName As String = ""
        Dim vsDDfileName As String = ""



        If pvDir = "" Then
            Return vbLoaded
        End If

        If DirExists(pvDir) = False Then
            Return vbLoaded
        End If

        If pvFileName = "" Then
            Return vbLoaded
        End If

        vsFullFileName = AddBackslash(pvDir, "\") & pvFileName

        If FileExists(vsFullFileName) = False Then
            Return vbLoaded
        End If

        ' Worked example: "PO12345_S01.txt" becomes "PO12345_S01". The first two characters are
        ' the document type, which leaves "12345_S01". The underscore is at 6, so the order is
        ' "12345" and the store is "S01". An underscore in first position is not > 1, so the whole
        ' remainder becomes the order number and the store is empty.
        vsDDfileName = GetFileNameNoExt(pvFileName)

        Dim vDocType As Object = Mid(vsDDfileName, 1, 2)

        vsDDfileName = Mid(vsDDfileName, 3)

        Dim vsStoreID As Object
        Dim vsOrderNo As Object

        Dim vPos As Object = InStr(1, vsDDfileName, "_", vbTextCompare)
        If vPos > 1 Then
            vsStoreID = Mid(vsDDfileName, vPos + 1)
            vsOrderNo = Mid(vsDDfileName, 1, vPos - 1)
        Else
            vsOrderNo = vsDDfileName
            vsStoreID = ""
        End If

        ' The outputs are set before the PO prefix check, so callers get the parsed numbers even
        ' when a non-PO file returns False.
        pvOrderNo = vsOrderNo
        pvStoreID = vsStoreID


        If UCase(Mid(pvFileName, 1, 2)) <> "PO" Then
            Return vbLoaded
        End If

        vSQL = "Select * from PO_H "
        vSQL &= " Where OrderNO = " & QuotStr(vsOrderNo, False)
        vrOrder = FitsDB.goFC.Execute(vSQL, 0)

        If vrOrder.[EOF] = False Then

            ' Overwrite deletes the PO_I detail rows before the PO_H header for the same order.
            If pbOverWrite = True Then

                vSQL = "Delete from PO_I "
                vSQL &= " Where OrderNO = " & QuotStr(vsOrderNo, False)
                FitsDB.goFC.Execute(vSQL, 0)

                vSQL = "Delete from PO_H "
                vSQL &= " Where OrderNO = " & QuotStr(vsOrderNo, False)
                FitsDB.goFC.Execute(vSQL, 0)

            Else
                vrOrder.Close()
                Return vbLoaded
            End If
        End If


        Dim vrTextStream As System.IO.StreamReader
        Dim vsFields As String
        Dim vsValues As String
        Dim vsRec As String
        Dim vlRec As Integer
        Dim vbData As Boolean
        Dim vsTableName As Object
        Dim vsAction As Object
        Dim vtAry As Object


        Dim iLine As Object
        Dim idxRNO As Object = -1

        vrTextStream = New System.IO.StreamReader(vsFullFileName, System.Text.Encoding.Default)

        vsFields = ""
        vsValues = ""
        vsRec = ""
        vlRec = 0
        vbData = False
        vsTableName = ""
        vsAction = ""
        iLine = 0


        While Not vrTextStream.EndOfStream
            vsRec = vrTextStream.ReadLine()
            iLine = iLine + 1

            ' "TABLECSV,PACK_OPT_DETL"
            If LeftFS(vsRec, 8) = "TABLECSV" Then
                ' Mid from 10 skips "TABLECSV," (nine characters), so "TABLECSV,PACK_OPT_DETL"
                ' gives "PACK_OPT_DETL".
                vsTableName = Mid(vsRec, 10)

                ' 是否刪除資料表
                Select Case UCase(vsTableName)
                    ' A section named DELETE stops reading at once and returns True. Later lines
                    ' are not read.
                    Case "DELETE"
                        vbLoaded = True
                        GoTo ExitProc

                    Case Else


                        ' 確定 vsTableName 存在
                        vbTableExists = FitsDB.goFC.TableExists(vsTableName)

                        ' An unknown table returns False. Rows already inserted from earlier
                        ' sections stay in the database.
                        If vbTableExists = False Then
                            vsMsg = "Table" & _T("不存在", "") & ",TableName = " & vsTableName
                            GoTo ExitProc
                        End If

                        vlRec = 0

                        ' 取得欄位
                        ' NO,ACXXXX,AINNOW1,ITEMID,NOW_QUAN,MPONO,ISPEC
                        vsRec = vrTextStream.ReadLine()
                        iLine = iLine + 1

                        If Len(vsRec) < 1 Then
                            vsMsg = _T("欄位定義行的格式錯誤", "") & ",TableName = " & vsTableName
                            GoTo ExitProc
                        End If

                        ' An RNO column is left out of the field list. Its index is kept so the
                        ' data cell at that position is skipped too. For example, header "RNO,A,B"
                        ' gives fields "A,B".
                        idxRNO = -1
                        vtAry = Split(vsRec, ",")
                        For iX As Object = 0 To UBound(vtAry, 1)
                            ' 欄位中只要有 RNO 這個欄就是筆數欄
                            Select Case UCase(vtAry(iX))
                                Case "RNO"
                                    idxRNO = iX

                                Case Else
                                    If iX = 0 Or (iX = 1 And idxRNO = 0) Then
                                        vsFields = vtAry(iX)
                                    Else
                                        vsFields = vsFields & "," & vtAry(iX)
                                    End If

                            End Select

                        Next

                        ' The header line has been consumed, so the following lines are treated as
                        ' data for this table.
                        Continue While
                End Select
            End If

            ' Lines before the first TABLECSV section are ignored.
            If vsTableName = "" Then
                Continue While
            End If

            vtAry = Split(vsRec, ",")


            For iX As Object = 0 To UBound(vtAry, 1)
                If iX = idxRNO Then Continue For
                ' An empty cell is sent as the SQL literal NULL.
                If Len(vtAry(iX)) < 1 Then
                    vtAry(iX) = "NULL"
                End If


                ' 將 ## 換成 '
                If LeftFS(vtAry(iX), 1) = "#" Then
                    vtAry(iX) = Replace(vtAry(iX), "#", "'")
                End If


                ' 日期格式調整
                Select Case Len(vtAry(iX))
                    ' ""04/10/2012""
                    Case Is = 12
                        If IsDate(UnQuot(vtAry(iX))) = True Then


                        End If

                        ' yyyy 年
                    Case Is = 21
                        If IsDate(UnQuot(vtAry(iX))) = True Then


                            ' A 21-character cell is a date-time with its quotes, such as
                            ' '2012/04/10 00:00:00'. When it parses as a date, a midnight time is
                            ' dropped, leaving '2012/04/10'.
                            If InStr(vtAry(iX), " 00:00:00") > 1 Then
                                vtAry(iX) = Replace(vtAry(iX), " 00:00:00", "")
                            End If

                        End If

                End Select


                ' Values are joined in header order. The same RNO skip keeps them aligned with
                ' vsFields.
                If iX = 0 Or (iX = 1 And idxRNO = 0) Then
                    vsValues = vtAry(iX)
                Else
                    vsValues = vsValues & "," & vtAry(iX)
                End If

            Next

            vlRec = vlRec + 1

            ' One INSERT is run per data line, using the column list from the latest header.
            vSQL = "INSERT INTO " & vsTableName
            vSQL &= " ( " & vsFields & " ) "
            vSQL &= " Values ( " & vsValues & " ) "
            FitsDB.goFC.Execute(vSQL, 0)

            DoEvents()

        End While


        ' True is returned only after the whole file has been read.
        vbData = True
        vbLoaded = True

ExitProc:
        On Error Resume Next
        ' Resume Next lets Close pass on a stream or record set that was never opened.
        vrTextStream.Close()
        vrOrder.Close()

        Return vbLoaded

ErrorHandler:
        ' The logged message carries the last SQL text, which shows the failing row.
        ErrorProc("LoadPOFile:" & vSQL)
        GoTo ExitProc
        Resume Next
    End Function

    ''' <summary>
    ''' Loads a TABLECSV-sectioned text file, inserting one row per data line. piRecCount receives
    ''' the row count of the last section, because the count resets at each TABLECSV line. The count
    ''' is set only when the whole file succeeds.
    ''' </summary>
    Public Function LoadBK3DDfile(psFileName As String, ByRef piRecCount As Integer)
        On Error GoTo ErrorHandler
        LoadBK3DDfile = False

        Dim vsMsg As String
        Dim vrTextStream As System.IO.StreamReader
        Dim vRec As Object
        Dim vlRec As Integer
        Dim vlCount As Integer
        Dim vsDDfileName As Object = GetFileName(psFileName)

        Dim vsValues As String
        Dim vsTableName As String
        Dim vtAry As Object
        Dim vlFirstCol As Integer

        ' For "DD20120410_X.txt", characters 3 to 10 give "20120410". From character 12 on, the
        ' text is cut at ".txt", which gives "X".
        Dim vsDDfileDate As Object = Mid(vsDDfileName, 3, 8)

        vsDDfileDate = DateAddSep(vsDDfileDate)

        Dim vsSpCol As Object = Mid(vsDDfileName, 12)

        Dim vPos As Object = InStr(1, vsSpCol, ".txt", vbTextCompare)
        If vPos > 1 Then
            vsSpCol = Mid(vsSpCol, 1, vPos - 1)
        End If


        vrTextStream = New System.IO.StreamReader(psFileName, System.Text.Encoding.Default)

        vsTableName = ""
        vsValues = ""
        vlRec = 0

        Dim idxFILEDATE As Integer
        Dim idxUPDDATE As Integer
        ' 處理欄位出現在第幾筆.

        Dim vsFields As String = ""

        While Not vrTextStream.EndOfStream
            vRec = vrTextStream.ReadLine()
            vlRec = vlRec + 1

            'DLDETAIL.CSV
            If LeftFS(vRec, 8) = "TABLECSV" Then
                vsTableName = Mid(vRec, 10)

                vlCount = 0

                idxFILEDATE = -1
                idxUPDDATE = -1

                ' 相容舊版報表格式第一個欄位會多個日期欄, 故檢查欄位名稱 ...
                vlFirstCol = 0

                ' M_SLIP and MATORDER lines carry one extra leading column, so reading starts at
                ' index 1 in both the header and the data.
                Select Case vsTableName
                    Case "M_SLIP", "MATORDER"
                        vlFirstCol = 1

                End Select

                vRec = vrTextStream.ReadLine()
                vlRec = vlRec + 1
                ' An empty header line stops loading and returns False.
                If Len(vRec) < 1 Then
                    GoTo ExitProc
                End If


                vtAry = Split(vRec, ",")
                For iX As Integer = vlFirstCol To UBound(vtAry, 1)
                    ' 紀錄欄位出現在第幾筆.
                    If iX = vlFirstCol Then
                        vsFields = vtAry(vlFirstCol)
                    Else
                        vsFields = vsFields & "," & vtAry(iX)
                    End If

                    ' The positions of FILEDATE and UPDDATE are recorded so these columns keep
                    ' their time part below.
                    Select Case UCase(vtAry(iX))
                        Case "FILEDATE"
                            idxFILEDATE = iX

                        Case "UPDDATE"
                            idxUPDDATE = iX

                    End Select

                Next

                Continue While
            End If


            vtAry = Split(vRec, ",")
            For iX As Integer = vlFirstCol To UBound(vtAry, 1)
                If Len(vtAry(iX)) < 1 Then
                    vtAry(iX) = "NULL"
                End If


                ' 將 ## 換成 '
                If LeftFS(vtAry(iX), 1) = "#" Then
                    vtAry(iX) = Replace(vtAry(iX), "#", "'")
                End If


                ' 日期格式調整
                Select Case Len(vtAry(iX))
                    ' ""04/10/2012""
                    Case Is = 12
                        If IsDate(UnQuot(vtAry(iX))) = True Then


                        End If

                        ' yyyy 年
                    Case Is = 21
                        If IsDate(UnQuot(vtAry(iX))) = True Then


                            ' Date-time cells in FILEDATE and UPDDATE keep their full value. In
                            ' every other column, " 00:00:00" and " 12:00:00" are removed.
                            Select Case iX
                                Case idxFILEDATE, idxUPDDATE


                                Case Else
                                    vtAry(iX) = Replace(vtAry(iX), " 00:00:00", "")
                                    vtAry(iX) = Replace(vtAry(iX), " 12:00:00", "")

                            End Select
                        End If

                End Select


                If iX = vlFirstCol Then
                    vsValues = vtAry(iX)
                Else
                    vsValues = vsValues & "," & vtAry(iX)
                End If

            Next


            vlCount = vlCount + 1

            vSQL = "INSERT INTO " & vsTableName
            vSQL &= " ( " & vsFields & " ) "
            vSQL &= " Values ( " & vsValues & " ) "

            FitsDB.goFC.Execute(vSQL, 0)

        End While


        piRecCount = vlCount
        LoadBK3DDfile = True

ExitProc:
        On Error Resume Next
        vrTextStream.Close()

        Exit Function


ErrorHandler:
        ' The error log names the file, the line reached and the rows inserted in the current
        ' section.
        vsMsg = "LoadDDfile_" & vsDDfileName & "_ERR> Line: " & vlRec & ", Rec: " & vlCount
        ErrorProc(vsMsg)
        GoTo ExitProc
        Resume Next

    End Function

    ''' <summary>
    ''' Looks up a shift by ID. When the shift is found, it returns True and fills pvShiftName. When
    ''' it is missing, it returns False and leaves pvShiftName unchanged.
    ''' </summary>
    Public Function getShiftName(pvShiftID As String, ByRef pvShiftName As String) As Boolean

        On Error GoTo ErrorHandler
        Dim vRes As Boolean = False

        vSQL = "Select * "
        vSQL &= " from SHIFT "
        vSQL &= " WHERE ShiftID = " & QuotStr(pvShiftID, False)

        Dim vrShift As FitsRS
        vrShift = FitsDB.goFC.Execute(vSQL, 0)
        If vrShift.[EOF] = True Then
            GoTo ExitProc
        End If

        pvShiftName = vrShift("ShiftName") & ""
        vRes = True

ExitProc:
        On Error Resume Next
        vrShift.Close()
        Return vRes

ErrorHandler:
        ErrorProc("getShiftName")
        GoTo ExitProc

        Resume Next
    End Function

End Module
