' Copies a fixed series of configuration tables into one transaction file as CSV sections: area
' and table layout, menu types and items, menu notes, materials and their usage, kitchen ports,
' shifts, report time ranges, codes and parameters. Each table is read through goFC with a query
' built in the shared vSQL variable. A non-empty result gets a label written by WriteText, and
' then its rows are written by the recordset's own WriteToCSV, both to pvTxnFile. The order of the
' sections in the file follows the order of the blocks below. The function returns True only when
' every block finishes; an empty TBLAREA or any error returns False.
Partial Module bmBK3
    Public Function DailyMenuBackup(ByVal pvStoreID As String, ByVal pvTxnFile As String)
        ' Any error jumps to ErrProc, which logs it and leaves through ExitProc. The result is set
        ' to True only at the end, so a failure part-way returns False, and the sections already
        ' written stay in the file.
        On Error GoTo ErrProc

        DailyMenuBackup = False
        'TBLAREA Table
        Dim rsT As FitsRS
        Dim vTblName

        ' TBLAREA is the only table whose emptiness stops the backup. With no area rows the
        ' function returns False before any other table is written. Every later table that is
        ' empty is simply left out of the file, and the run goes on.
        vTblName = "TABLECSV_TBLAREA"
        vSQL = "SELECT AreaNo, AreaName, Remark"
        vSQL = vSQL & " FROM TBLAREA ORDER BY AreaNo"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                ' The label goes in before the rows, so each CSV section in pvTxnFile follows the
                ' name of the table it came from.
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            Else
                Exit Function
            End If
        End With

        'TBLINFO Table
        vTblName = "TABLECSV_TBLINFO"
        vSQL = "SELECT AreaNo, TblNo, TblName, TblType"
        ' SeqCount is not read from TBLINFO; every exported row carries the constant 0 in that
        ' column.
        vSQL = vSQL & " , TblSeat, 0 as SeqCount, DispTop, DispLeft"
        vSQL = vSQL & " , DispWidth, DispHeight, Remark"
        vSQL = vSQL & " From TBLINFO  ORDER BY AreaNo, TblNo"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'MENUTYPE Table
        vTblName = "TABLECSV_MENUTYPE"
        vSQL = "SELECT TypeNo, TypeName, Price1Cap, "
        vSQL = vSQL & " Price2Cap , Price3Cap, Discount, Remark"
        vSQL = vSQL & " FROM MENUTYPE ORDER BY TypeNo"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'MENUITEM Table (if fields.count=11 then CtrlFlag, AvailTime not exist)
        On Error Resume Next
        ' Resume Next lets a failure of the query with CtrlFlag and AvailTime set Err.Number
        ' instead of jumping to ErrProc. Clearing Err first keeps an older error value from
        ' forcing the fallback.
        Err.Clear()
        vTblName = "TABLECSV_MENUITEM"
        vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
        vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
        vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark "
        vSQL = vSQL & " , CtrlFlag, AvailTime "
        vSQL = vSQL & " FROM MENUITEM  ORDER BY TypeNo, ItemNo "
        rsT = goFC.Execute(vSQL, 0)
        ' The query failed, so it is retried without CtrlFlag and AvailTime. Normal error handling
        ' is restored first, so a failure of the retry goes to ErrProc.
        If Err.Number <> 0 Then
            On Error GoTo ErrProc
            vSQL = "SELECT TypeNo, ItemNo, ItemName, ItemCode, "
            vSQL = vSQL & " ItemType, Price1, Price2, Price3,"
            vSQL = vSQL & " KPtype , OpenCode, ImgFile, Remark"
            vSQL = vSQL & " FROM MENUITEM  ORDER BY TypeNo, ItemNo "
            rsT = goFC.Execute(vSQL, 0)
        End If
        ' This restores error handling on the path where the first query succeeded, so a failure
        ' while writing MENUITEM is logged instead of being ignored.
        On Error GoTo ErrProc
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With
        On Error GoTo ErrProc

        'MenuNote Table
        vTblName = "TABLECSV_MENUNOTE"
        vSQL = "SELECT TypeNo, ListNo, ItemNote, Remark"
        vSQL = vSQL & " FROM MENUNOTE ORDER BY TypeNo, ListNo"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'MatList Table
        vTblName = "TABLECSV_MATLIST"
        vSQL = "SELECT MatNo, MatType, MatName, "
        vSQL = vSQL & " MatUnit, MatPrice, Remark"
        vSQL = vSQL & " FROM MATLIST ORDER BY MatNo, MatName"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'MatUsage Table
        vTblName = "TABLECSV_MATUSAGE"
        vSQL = "SELECT MatName, ItemName, UQty1, "
        vSQL = vSQL & " UQty2, UQty3, Remark, StkNo, UUnit "
        vSQL = vSQL & " FROM MATUSAGE ORDER BY MatName, ItemName"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'KPort Table
        vTblName = "TABLECSV_KPORT"
        vSQL = "SELECT KPort, KPortType, KPortName, PrintList, PrintItem, Remark"
        vSQL = vSQL & " FROM KPORT  ORDER BY KPort"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'SHIFT Table
        vTblName = "TABLECSV_SHIFT"
        vSQL = "SELECT ShiftID, ShiftName, TimeB, TimeE, Remark"
        vSQL = vSQL & " FROM SHIFT  ORDER BY ShiftID "
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'RPTTIMESET Table
        vTblName = "TABLECSV_RPTTIMESET"
        vSQL = "SELECT ListNo, RptTimeName, TimeB, TimeE, Remark"
        vSQL = vSQL & "  From RPTTIMESET"
        vSQL = vSQL & " ORDER BY ListNo"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'xxCODETYPE Table
        vTblName = "TABLECSV_xxCODETYPE"
        vSQL = "SELECT CodeType, CodeDscp, SysFlag, CodeLen"
        vSQL = vSQL & " FROM xxCODETYPE ORDER BY CodeType"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'xxCODE Table
        vTblName = "TABLECSV_xxCODE"
        vSQL = "SELECT CodeType, Code, Dscp, Remark, ProgCode "
        vSQL = vSQL & " FROM xxCODE  ORDER BY CodeType, Code"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        'xxPARAM Table
        vTblName = "TABLECSV_xxPARAM"
        vSQL = "SELECT ParamID, ParamName, ParamValue, Remark"
        ' The rows are ordered by RNo even though RNo is not among the exported columns. The
        ' parameters therefore appear in RNo order rather than by ParamID.
        vSQL = vSQL & " FROM xxPARAM  ORDER BY RNo"
        rsT = goFC.Execute(vSQL, 0)
        With rsT
            If Not .EOF Then
                Call WriteText(vTblName, pvTxnFile, Nothing)
                .WriteToCSV(pvTxnFile, "", True)
            End If
        End With

        ' This line is reached only when every query and write above succeeded without jumping to
        ' ErrProc.
        DailyMenuBackup = True
ExitProc:
        ' Errors are ignored from here on, so nothing raised while leaving can start the error
        ' handler again.
        On Error Resume Next
        Exit Function
ErrProc:
        ' ErrorProc receives a fixed label naming this routine. The result was never set to True
        ' on this path, so it stays False.
        Call ErrorProc("bmBK3_DailyMenuBackup")
        GoTo ExitProc
        Resume Next
    End Function
End Module
