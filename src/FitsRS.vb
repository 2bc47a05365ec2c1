Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' The rows of a query: each field read as text (Null as ""), by position or by name in any case,
''' and written out as text lines or in the CSV form that LoadPOFile reads back.
''' </summary>
Public Class FitsRS
    Implements IRecordSetBase

    Private moRS As ADODB.Recordset

    Public Sub New(ByVal poRS As ADODB.Recordset)
        moRS = poRS
    End Sub

    Default Public ReadOnly Property Item(ByVal Index As Integer) As String Implements IRecordSetBase.Item
        Get
            Return FieldText(moRS.Fields(Index))
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal FieldName As String) As String Implements IRecordSetBase.Item
        Get
            Return FieldText(moRS.Fields(FieldName))
        End Get
    End Property

    ''' <summary>A date as gCalendar, with " HH:mm:ss" when it has a time of day.</summary>
    Private Function FieldText(ByVal poField As ADODB.Field) As String
        Dim lvValue As Object = poField.Value
        If lvValue Is Nothing OrElse IsDBNull(lvValue) Then Return ""
        If TypeOf lvValue Is Date Then
            If CDate(lvValue).TimeOfDay.Ticks = 0 Then Return FormatFS(lvValue, gCalendar)
            Return FormatFS(lvValue, gCalendar & " HH:mm:ss")
        End If
        Return CStr(lvValue)
    End Function

    Public ReadOnly Property EOF() As Boolean Implements IRecordSetBase.EOF
        Get
            Return moRS.EOF
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements IRecordSetBase.MoveNext
        moRS.MoveNext()
        Return Not moRS.EOF
    End Function

    Public Function MovePrevious() As Boolean Implements IRecordSetBase.MovePrevious
        moRS.MovePrevious()
        Return Not moRS.BOF
    End Function

    Public Function MoveLast() As Boolean Implements IRecordSetBase.MoveLast
        moRS.MoveLast()
        Return Not moRS.EOF
    End Function

    Public Function MoveFirst() As Boolean Implements IRecordSetBase.MoveFirst
        moRS.MoveFirst()
        Return Not moRS.EOF
    End Function

    Public ReadOnly Property FieldCount() As Integer Implements IRecordSetBase.FieldCount
        Get
            Return moRS.Fields.Count
        End Get
    End Property

    Public ReadOnly Property FieldName(ByVal Index As Integer) As String
        Get
            Return moRS.Fields(Index).Name
        End Get
    End Property

    Public ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType Implements IRecordSetBase.DataType
        Get
            Select Case moRS.Fields(Index).Type
                Case ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adBigInt, ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adDecimal
                    Return FitsDataType.Numeric
                Case ADODB.DataTypeEnum.adDate
                    Return FitsDataType.DateTime
                Case ADODB.DataTypeEnum.adVarWChar
                    Return FitsDataType.Text
                Case Else
                    Return FitsDataType.Unknown
            End Select
        End Get
    End Property

    ''' <summary>The position of the field, -1 when there is none of that name.</summary>
    Public ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer Implements IRecordSetBase.IndexOf
        Get
            For liField As Integer = 0 To moRS.Fields.Count - 1
                If String.Compare(moRS.Fields(liField).Name, psFieldName, True) = 0 Then Return liField
            Next
            Return -1
        End Get
    End Property

    ''' <summary>True when the query gave no rows.</summary>
    Public ReadOnly Property IsNull() As Boolean Implements IRecordSetBase.IsNull
        Get
            Return moRS.RecordCount = 0
        End Get
    End Property

    Public Sub Close()
        moRS.Close()
    End Sub

    Public Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return WriteToFile(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, pbQuot, psSeparator)
    End Function

    ''' <summary>
    ''' All rows as text lines (WriteToLine), after the label line TABLECSV,&lt;table&gt; when a table
    ''' is named and a line of the field names.
    ''' </summary>
    Public Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean Implements IRecordSetBase.WriteToFile
        Return WriteRows(psFileName, pEncoding, psTableName, pbAppend, psSeparator, Function() WriteToLine(pbQuot, psSeparator))
    End Function

    ''' <summary>The current row as one line: the fields' text joined by psSeparator, each in double quotes when pbQuot.</summary>
    Public Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String Implements IRecordSetBase.WriteToLine
        Dim lsFields As New List(Of String)
        For liField As Integer = 0 To moRS.Fields.Count - 1
            If pbQuot Then
                lsFields.Add("""" & Replace(Item(liField), """", """""") & """")
            Else
                lsFields.Add(Item(liField))
            End If
        Next
        Return String.Join(psSeparator, lsFields)
    End Function

    ''' <summary>
    ''' All rows in the form LoadPOFile reads back: label line TABLECSV,&lt;table&gt; when a table is
    ''' named, the field names, then a line a row of text as SQL literals, dates as
    ''' #yyyy/MM/dd HH:mm:ss#, bare numbers and empty Nulls.
    ''' </summary>
    Public Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean Implements IRecordSetBase.WriteToCSV
        Return WriteRows(psFileName, System.Text.Encoding.Default, psTableName, pbAppend, ",", AddressOf CSVLine)
    End Function

    Private Function CSVLine() As String
        Dim lsFields As New List(Of String)
        Dim lvValue As Object
        For liField As Integer = 0 To moRS.Fields.Count - 1
            lvValue = moRS.Fields(liField).Value
            If IsDBNull(lvValue) OrElse lvValue Is Nothing Then
                lsFields.Add("")
            ElseIf DataType(liField) = FitsDataType.DateTime Then
                lsFields.Add("#" & Format(CDate(lvValue), "yyyy/MM/dd HH:mm:ss") & "#")
            ElseIf DataType(liField) = FitsDataType.Numeric Then
                lsFields.Add(CStr(lvValue))
            Else
                lsFields.Add(QuotStr(CStr(lvValue), False))
            End If
        Next
        Return String.Join(",", lsFields)
    End Function

    Private Function WriteRows(ByVal psFileName As String, ByVal poEncoding As System.Text.Encoding, ByVal psTableName As String,
                               ByVal pbAppend As Boolean, ByVal psSeparator As String, ByVal poLine As Func(Of String)) As Boolean
        On Error GoTo ErrorHandler
        Dim lsNames As New List(Of String)
        WriteRows = False
        Dim loWriter As New StreamWriter(psFileName, pbAppend, poEncoding)
        If psTableName <> "" Then loWriter.WriteLine("TABLECSV," & psTableName)
        For liField As Integer = 0 To moRS.Fields.Count - 1
            lsNames.Add(moRS.Fields(liField).Name)
        Next
        loWriter.WriteLine(String.Join(psSeparator, lsNames))
        If moRS.RecordCount > 0 Then moRS.MoveFirst()
        Do While Not moRS.EOF
            loWriter.WriteLine(poLine())
            moRS.MoveNext()
        Loop
        loWriter.Close()
        WriteRows = True
        Exit Function
ErrorHandler:
        ErrorSave("FitsRS.WriteRows", psFileName)
    End Function
End Class
