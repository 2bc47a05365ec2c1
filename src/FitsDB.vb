Option Strict Off
Option Explicit On

''' <summary>The program's connection to its database, made by InitAP7Prog.</summary>
Public Module FitsDB
    Public goFC As FitsConnection
End Module

''' <summary>
''' A database connection over ADO: SQL in, FitsRS out, plus the parameter table xxPARAM, the
''' numbering table xxSEQNO and the date literals of the database.
''' </summary>
Public Class FitsConnection
    Implements IConnection

    Private moCnt As ADODB.Connection
    Private msCntStr As String

    ''' <summary>The SQL that Execute runs when it is given none.</summary>
    Public Property SQL As String = ""

    Public Sub New(ByVal poCnt As ADODB.Connection, ByVal psCntStr As String)
        moCnt = poCnt
        msCntStr = psCntStr
    End Sub

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return moCnt IsNot Nothing AndAlso moCnt.State = ADODB.ObjectStateEnum.adStateOpen
        End Get
    End Property

    ''' <summary>The kind of database, from the connection string.</summary>
    Public ReadOnly Property Dscp As DBType
        Get
            Dim lsCntStr As String = UCase(msCntStr)
            If InStr(lsCntStr, "SQLITE") > 0 Then Return DBType.SQLite
            If InStr(lsCntStr, "POSTGRES") > 0 Or InStr(lsCntStr, "PGSQL") > 0 Then Return DBType.Postgres
            If InStr(lsCntStr, "SQL SERVER") > 0 Or InStr(lsCntStr, "SQLOLEDB") > 0 Or InStr(lsCntStr, "SQLNCLI") > 0 Then Return DBType.MSSQL
            If InStr(lsCntStr, "JET") > 0 Or InStr(lsCntStr, "ACCESS") > 0 Or InStr(lsCntStr, "ACE.OLEDB") > 0 Then Return DBType.Access
            If InStr(lsCntStr, "ORACLE") > 0 Or InStr(lsCntStr, "ORAOLEDB") > 0 Then Return DBType.Oracle
            Return DBType.Unknow
        End Get
    End Property

    ''' <summary>Runs psSQL (or SQL when it is ""), fills the count of rows it changed; raises on an SQL error.</summary>
    Public Function Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As FitsRS
        Dim lvRecAffected As Object = 0
        If psSQL = "" Then psSQL = SQL
        Execute = New FitsRS(moCnt.Execute(psSQL, lvRecAffected))
        piRecAffected = CInt(lvRecAffected)
    End Function

    Private Function IConnection_Execute(Optional ByVal psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase Implements IConnection.Execute
        Return Execute(psSQL, piRecAffected)
    End Function

    ''' <summary>Runs SQL whose ? marks take pvValues, in order.</summary>
    Friend Function ExecuteParam(ByVal psSQL As String, ByRef piRecAffected As Integer, ByVal ParamArray pvValues() As Object) As FitsRS
        Dim loCmd As New ADODB.Command
        Dim lvRecAffected As Object = 0
        loCmd.ActiveConnection = moCnt
        loCmd.CommandText = psSQL
        ExecuteParam = New FitsRS(loCmd.Execute(lvRecAffected, pvValues))
        piRecAffected = CInt(lvRecAffected)
    End Function

    ''' <summary>The date as a quoted literal in the stored form (gCalendar).</summary>
    Public Function QuotDate(ByVal pvDate As Object) As String
        Return "'" & FormatFS(pvDate, gCalendar) & "'"
    End Function

    ''' <summary>Now as a quoted date-time literal in the stored form.</summary>
    Public Function GetDateString() As String
        Return "'" & FormatFS(Now, gCalendar & " HH:mm:ss") & "'"
    End Function

    ''' <summary>The RNo of the row this connection inserted last.</summary>
    Public Function GetNewRNo() As Integer
        Select Case Dscp
            Case DBType.SQLite : Return ValFS(Execute("SELECT last_insert_rowid()")(0))
            Case DBType.Postgres : Return ValFS(Execute("SELECT lastval()")(0))
            Case Else : Return ValFS(Execute("SELECT @@IDENTITY")(0))
        End Select
    End Function

    ''' <summary>
    ''' The next number of the counter of psKey for the date psNoByDate (yyyyMMdd); a counter of an
    ''' earlier date starts again at 1 and its last number comes back in psExpiredNo (date-number).
    ''' </summary>
    Public Function GetNextXXNo(ByVal psKey As String, ByVal psNoByDate As String, ByRef piNo As Integer, ByRef psExpiredNo As String) As Boolean
        On Error GoTo ErrorHandler
        Dim loRS As FitsRS

        GetNextXXNo = False
        psExpiredNo = ""
        loRS = ExecuteParam("SELECT NoByDate, LastNo FROM xxSEQNO WHERE SeqKey = ?", 0, psKey)
        If loRS.EOF Then
            piNo = 1
            ExecuteParam("INSERT INTO xxSEQNO (SeqKey, NoByDate, LastNo, FileDate) VALUES (?, ?, ?, ?)", 0,
                         psKey, psNoByDate, piNo, FormatFS(Now, gCalendar & " HH:mm:ss"))
        Else
            If loRS("NoByDate") = psNoByDate Then
                piNo = ValFS(loRS("LastNo")) + 1
            Else
                psExpiredNo = loRS("NoByDate") & "-" & loRS("LastNo")
                piNo = 1
            End If
            ExecuteParam("UPDATE xxSEQNO SET NoByDate = ?, LastNo = ?, UpdDate = ? WHERE SeqKey = ?", 0,
                         psNoByDate, piNo, FormatFS(Now, gCalendar & " HH:mm:ss"), psKey)
        End If
        GetNextXXNo = True
        Exit Function
ErrorHandler:
        ErrorProc("GetNextXXNo")
    End Function

    ''' <summary>The value of the xxPARAM row psID (any case); False when there is no such row.</summary>
    Public Function GetParamValue(ByVal psID As String, ByRef psValue As String) As Boolean
        Dim loRS As FitsRS = ExecuteParam("SELECT ParamValue FROM xxPARAM WHERE ParamID = ?", 0, psID)
        If loRS.EOF Then Return False
        psValue = loRS("ParamValue")
        Return True
    End Function

    ''' <summary>Writes the value of the xxPARAM row psID, adding the row when there is none.</summary>
    Public Function SetParamValue(ByVal psID As String, ByVal psValue As String) As Boolean
        Dim liRec As Integer
        Dim lsNow As String = FormatFS(Now, gCalendar & " HH:mm:ss")
        ExecuteParam("UPDATE xxPARAM SET ParamValue = ?, UpdDate = ? WHERE ParamID = ?", liRec, psValue, lsNow, psID)
        If liRec < 1 Then
            ExecuteParam("INSERT INTO xxPARAM (ParamID, ParamName, ParamValue, FileDate) VALUES (?, ?, ?, ?)", liRec, psID, psID, psValue, lsNow)
        End If
        Return liRec > 0
    End Function

    ''' <summary>The value of the xxPARAM row psID, "" when there is none.</summary>
    Public Function Param(ByVal psID As String) As String
        Dim lsValue As String = ""
        If Not GetParamValue(psID, lsValue) Then Return ""
        Return lsValue
    End Function

    Public Function TableExists(ByVal psTable As String) As Boolean
        On Error GoTo ErrorHandler
        Execute("SELECT count(*) FROM " & psTable & " WHERE 1 <> 1")
        Return True
ErrorHandler:
        Return False
    End Function
End Class
