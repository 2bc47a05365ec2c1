' Stand-in for ADO (ADODB), a COM library that is not here: the few ADO calls the project makes,
' handed on to ODBC (System.Data.Odbc). A connection string is an ODBC one, as in ADO without Provider=.
Imports System.Data.Odbc

Namespace Global.ADODB

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum DataTypeEnum
        adEmpty = 0
        adInteger = 3
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adDecimal = 14
        adBigInt = 20
        adVarWChar = 202
    End Enum

    Public Class Connection
        Private moCnt As OdbcConnection
        Public Property ConnectionString As String = ""
        Public Property ConnectionTimeout As Integer = 15

        Public ReadOnly Property State As Integer
            Get
                If moCnt IsNot Nothing AndAlso moCnt.State = ConnectionState.Open Then Return ObjectStateEnum.adStateOpen
                Return ObjectStateEnum.adStateClosed
            End Get
        End Property

        Public Sub Open(Optional ByVal ConnectionString As String = "")
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            moCnt = New OdbcConnection(Me.ConnectionString)
            moCnt.ConnectionTimeout = Me.ConnectionTimeout
            moCnt.Open()
        End Sub

        Public Sub Close()
            If moCnt IsNot Nothing Then moCnt.Close()
        End Sub

        ''' <summary>
        ''' Options is ignored here, though in ADO it says how CommandText is to be read. A
        ''' statement that returns no rows gives an open, empty recordset with no fields here, where
        ''' ADO hands back a closed one.
        ''' </summary>
        Public Function Execute(ByVal CommandText As String, Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Return Run(CommandText, Nothing, RecordsAffected)
        End Function

        Friend Function Run(ByVal psSQL As String, ByVal pvValues() As Object, ByRef RecordsAffected As Object) As Recordset
            Dim loCmd As OdbcCommand = moCnt.CreateCommand()
            loCmd.CommandText = psSQL
            If pvValues IsNot Nothing Then
                For Each lvValue As Object In pvValues
                    loCmd.Parameters.Add(New OdbcParameter("", If(lvValue, DBNull.Value)))
                Next
            End If
            Dim loRS As New Recordset
            Using loReader As OdbcDataReader = loCmd.ExecuteReader()
                For liCol As Integer = 0 To loReader.FieldCount - 1
                    loRS.Fields.Add(New Field(loReader.GetName(liCol), loReader.GetFieldType(liCol)))
                Next
                While loReader.FieldCount > 0 AndAlso loReader.Read()
                    Dim lvRow(loReader.FieldCount - 1) As Object
                    loReader.GetValues(lvRow)
                    loRS.Rows.Add(lvRow)
                End While
                RecordsAffected = loReader.RecordsAffected
            End Using
            loRS.MoveFirst()
            Return loRS
        End Function
    End Class

    ''' <summary>ADO's Command, for SQL with ? parameters: Execute(RecordsAffected, values).</summary>
    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""

        Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional ByVal Parameters As Object() = Nothing, Optional ByVal Options As Integer = -1) As Recordset
            Return ActiveConnection.Run(CommandText, Parameters, RecordsAffected)
        End Function
    End Class

    Public Class Field
        Private msName As String
        Private moType As Type
        Friend Owner As Recordset
        Friend Index As Integer

        Friend Sub New(ByVal psName As String, ByVal poType As Type)
            msName = psName
            moType = poType
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return msName
            End Get
        End Property

        ''' <summary>
        ''' The mapping is coarser than ADO's: Int16 and Byte become adInteger and Single becomes
        ''' adDouble, where ADO reports adSmallInt and adSingle; every other type, strings included,
        ''' becomes adVarWChar.
        ''' </summary>
        Public ReadOnly Property Type As DataTypeEnum
            Get
                Select Case System.Type.GetTypeCode(moType)
                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Byte : Return DataTypeEnum.adInteger
                    Case TypeCode.Int64 : Return DataTypeEnum.adBigInt
                    Case TypeCode.Double, TypeCode.Single : Return DataTypeEnum.adDouble
                    Case TypeCode.Decimal : Return DataTypeEnum.adDecimal
                    Case TypeCode.DateTime : Return DataTypeEnum.adDate
                    Case TypeCode.Boolean : Return DataTypeEnum.adBoolean
                    Case Else : Return DataTypeEnum.adVarWChar
                End Select
            End Get
        End Property

        Public ReadOnly Property Value As Object
            Get
                If Owner.EOF Or Owner.BOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
                Return Owner.Rows(Owner.AbsolutePosition - 1)(Index)
            End Get
        End Property
    End Class

    Public Class Fields
        Private moList As New List(Of Field)
        Private moOwner As Recordset

        Friend Sub New(ByVal poOwner As Recordset)
            moOwner = poOwner
        End Sub

        Friend Sub Add(ByVal poField As Field)
            poField.Owner = moOwner
            poField.Index = moList.Count
            moList.Add(poField)
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return moList.Count
            End Get
        End Property

        ''' <summary>A field by its position or by its name, in any case.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    For Each loField As Field In moList
                        If String.Compare(loField.Name, CStr(Index), True) = 0 Then Return loField
                    Next
                    Throw New IndexOutOfRangeException("Item cannot be found in the collection: " & CStr(Index))
                End If
                Return moList(CInt(Index))
            End Get
        End Property
    End Class

    Public Class Recordset
        Friend Rows As New List(Of Object())
        Private miPos As Integer
        Public ReadOnly Fields As Fields

        Public Sub New()
            Fields = New Fields(Me)
        End Sub

        ''' <summary>1-based position of the current row; 0 before the first, Count + 1 after the last.</summary>
        Public ReadOnly Property AbsolutePosition As Integer
            Get
                Return miPos
            End Get
        End Property

        ''' <summary>
        ''' This is always the number of rows read ahead, whereas ADO gives -1 for the forward-only
        ''' recordset that Execute returns.
        ''' </summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Count
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return miPos > Rows.Count Or Rows.Count = 0
            End Get
        End Property

        Public ReadOnly Property BOF As Boolean
            Get
                Return miPos < 1
            End Get
        End Property

        Public Sub MoveFirst()
            miPos = If(Rows.Count = 0, 0, 1)
        End Sub

        Public Sub MoveLast()
            miPos = Rows.Count
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
            miPos += 1
        End Sub

        ''' <summary>
        ''' Moving back works here on every recordset, while ADO refuses MovePrevious on a
        ''' forward-only one.
        ''' </summary>
        Public Sub MovePrevious()
            If BOF Then Throw New InvalidOperationException("Either BOF or EOF is True.")
            miPos -= 1
        End Sub

        Public Sub Close()
            Rows.Clear()
            miPos = 0
        End Sub
    End Class

End Namespace
