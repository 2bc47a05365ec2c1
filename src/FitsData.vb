Option Strict Off
Option Explicit On

''' <summary>
''' One record of a table as named fields (any case): empty, or taken from the current row of a
''' FitsRS. A record class such as xxPARAM reads and writes its columns through Item.
''' </summary>
Public Class FitsData
    Protected msTable As String
    Protected moCnt As FitsConnection
    Private moFields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal psTable As String)
        msTable = psTable
    End Sub

    Public Sub New(ByVal psTable As String, ByVal poCnt As FitsConnection)
        msTable = psTable
        moCnt = poCnt
    End Sub

    Public Sub New(ByVal psTable As String, ByVal poRS As FitsRS)
        msTable = psTable
        If poRS.EOF Then Exit Sub
        For liField As Integer = 0 To poRS.FieldCount - 1
            moFields(poRS.FieldName(liField)) = poRS(liField)
        Next
    End Sub

    ''' <summary>The field's text, "" when it is not set.</summary>
    Default Public Property Item(ByVal psName As String) As String
        Get
            Dim lsValue As String = ""
            If Not moFields.TryGetValue(psName, lsValue) Then lsValue = ""
            Return lsValue
        End Get
        Set(ByVal Value As String)
            moFields(psName) = Value
        End Set
    End Property
End Class
