Partial Module bmBK3

#Region "Clear data"
    Public Function ClearTxnData(ByVal pvTxnDate)
        On Error GoTo ErrHandler
        ' False stays the result only if the date check fails, because the error handler resumes
        ' after a failed statement and the remaining deletes still run.
        ClearTxnData = False
        If IsDate(pvTxnDate) = False Then Exit Function

        Dim lvActionID As String
        Dim lvDate = pvTxnDate
        Dim lvTable As Object

        'Clear M_CHECK
        lvTable = "M_CHECK"
        ' The SQL text and the affected-row count are held in vSQL and vRecAffected, which are not
        ' local to this function, and each Execute overwrites both.
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear ORDERI
        lvTable = "ORDERI"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear ORDERH
        lvTable = "ORDERH"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear INVOICE
        lvTable = "INVOICE"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear OCHECK
        lvTable = "OCHECK"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear M_SLIP
        lvTable = "M_SLIP"
        vSQL = "DELETE FROM " & lvTable
        ' Several tables below keep the date under another column (SlipDate, SCDate, OrderDate,
        ' TxnDate, TransDate), so each WHERE clause names its own column.
        vSQL = vSQL & " WHERE SlipDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)


        'Clear MATRPT
        lvTable = "MATRPT"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE SCDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear MATORDER
        lvTable = "MATORDER"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OrderDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear MATIO
        lvTable = "MATIO"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear VCardLog
        lvTable = "VCardLog"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE TxnDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear VIPPointI
        lvTable = "VIPPointI"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE TransDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)

        'Clear TK_H
        On Error Resume Next
        ' From here on, errors move straight to the next statement without reaching ErrorProc.
        lvTable = "TK_H"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE TKDateS = " & goFC.QuotDate(lvDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID)
        goFC.Execute(vSQL, vRecAffected)
        ' A count of zero or less writes the whole SQL to the log for checking, and otherwise only
        ' the count is logged.
        If vRecAffected <= 0 Then
            WriteLog("TK_H SQL:" & vSQL)
        Else
            WriteLog("TK_H del:" & vRecAffected)
        End If

        'Clear TK_I
        lvTable = "TK_I"
        vSQL = "DELETE FROM " & lvTable
        ' A row is deleted when its TKDateS matches with StoreID equal to this store, or when its
        ' TKDateU matches with UStoreID equal to this store.
        vSQL = vSQL & " WHERE ( TKDateS = " & goFC.QuotDate(lvDate)
        vSQL = vSQL & "   and StoreID = " & QuotStr(gStoreID) & ")"
        vSQL = vSQL & "  or ( TKDateU = " & goFC.QuotDate(lvDate)
        vSQL = vSQL & "   and UStoreID = " & QuotStr(gStoreID) & ")"
        goFC.Execute(vSQL, vRecAffected)
        If vRecAffected <= 0 Then
            WriteLog("TK_I SQL:" & vSQL)
            WriteLog("TK_I del:" & vRecAffected)
        End If

        'UCardLog
        lvTable = "UCardLog"
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
        goFC.Execute(vSQL, vRecAffected)


        'UCardLog2
        If DBTableExists(goFC, "UCardLog2") Then
            lvTable = "UCardLog2"
            vSQL = "DELETE FROM " & lvTable
            vSQL = vSQL & " WHERE OPDate = " & goFC.QuotDate(lvDate)
            goFC.Execute(vSQL, vRecAffected)
        End If


        'Clear xxAPLog
        lvTable = "xxAPLog"
        ' xxAPLog is matched on ActionID equal to the date as FormatFS renders it with this
        ' pattern, not on a date column.
        lvActionID = FormatFS(lvDate, "yyyyMMDD")
        vSQL = "DELETE FROM " & lvTable
        vSQL = vSQL & " WHERE ActionID = " & QuotStr(lvActionID)
        goFC.Execute(vSQL, vRecAffected)

        ClearTxnData = True
        On Error Resume Next
        Exit Function
ErrHandler:
        ' Resume Next returns control to the statement after the one that failed.
        ErrorProc("fdBK3_ClearTxnData")
        Resume Next
    End Function
#End Region
End Module
