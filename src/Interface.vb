''' <summary>
''' Declares the contract between a connection and the record sets it yields: Execute runs a SQL
''' string and returns an IRecordSetBase, which callers walk as a cursor, read by field position or
''' name, classify per field through FitsDataType, and export as delimited text.
''' </summary>
Public Interface IConnection
    ''' <summary>
    ''' piRecAffected is ByRef, so an implementation can write a value back into the caller's
    ''' variable.
    ''' </summary>
    Function Execute(Optional psSQL As String = "", Optional ByRef piRecAffected As Integer = 0) As IRecordSetBase

End Interface

Public Interface IRecordSetBase
    ReadOnly Property Item(ByVal Index As Integer) As String
    ReadOnly Property Item(ByVal FieldName As String) As String
    ReadOnly Property EOF() As Boolean
    Function MoveNext() As Boolean
    Function MovePrevious() As Boolean
    Function MoveLast() As Boolean
    Function MoveFirst() As Boolean
    ReadOnly Property FieldCount() As Integer
    ReadOnly Property DataType(ByVal Index As Integer) As FitsDataType
    ReadOnly Property IndexOf(ByVal psFieldName As String) As Integer
    ReadOnly Property IsNull() As Boolean
    ''' <summary>
    ''' Quoting and a comma separator are the defaults; the next overload adds an explicit text
    ''' encoding.
    ''' </summary>
    Function WriteToFile(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
    Function WriteToFile(ByVal psFileName As String, ByVal pEncoding As System.Text.Encoding, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False, Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As Boolean
    Function WriteToLine(Optional ByVal pbQuot As Boolean = True, Optional ByVal psSeparator As String = ",") As String
    Function WriteToCSV(ByVal psFileName As String, Optional ByVal psTableName As String = "", Optional ByVal pbAppend As Boolean = False) As Boolean

End Interface
