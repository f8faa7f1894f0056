' Stand-in for the ERP's DI API (SAPbobsCOM): a recordset that runs SQL on the company database.

Public Class Recordset
    Private ReadOnly oCompany As Company
    Private oRows As New List(Of Object())
    Private iRow As Integer
    Private oFields As New Fields

    Friend Sub New(ByVal pCompany As Company)
        oCompany = pCompany
    End Sub

    ''' <summary>
    ''' Runs pSql directly on SQLite, so queries must use SQLite's dialect, unlike the DI API, which
    ''' passes them to the company's own database server.
    ''' </summary>
    Public Sub DoQuery(ByVal pSql As String)
        oRows = New List(Of Object())
        oFields = New Fields
        Using vReader = oCompany.Command(pSql).ExecuteReader()
            For i As Integer = 0 To vReader.FieldCount - 1
                oFields.Add(vReader.GetName(i), Nothing)
            Next
            While vReader.Read()
                Dim vValues(vReader.FieldCount - 1) As Object
                vReader.GetValues(vValues)
                oRows.Add(vValues)
            End While
        End Using
        iRow = 0
        ShowRow()
    End Sub

    Public ReadOnly Property EoF As Boolean
        Get
            Return iRow >= oRows.Count
        End Get
    End Property

    Public Sub MoveNext()
        iRow += 1
        ShowRow()
    End Sub

    Public ReadOnly Property Fields As Fields
        Get
            Return oFields
        End Get
    End Property

    Private Sub ShowRow()
        If EoF Then Exit Sub
        For i As Integer = 0 To oFields.Count - 1
            oFields.Item(i).Value = oRows(iRow)(i)
        Next
    End Sub
End Class

Public Class Fields
    Private ReadOnly oItems As New List(Of Field)

    Public ReadOnly Property Count As Integer
        Get
            Return oItems.Count
        End Get
    End Property

    ''' <summary>
    ''' By position, or by name in any letter case; an unknown name throws.
    ''' </summary>
    Public Function Item(ByVal pIndex As Object) As Field
        If TypeOf pIndex Is String Then
            Dim vField As Field = oItems.Find(Function(f) String.Equals(f.Name, pIndex, StringComparison.OrdinalIgnoreCase))
            If vField Is Nothing Then Throw New ArgumentException("Field " & pIndex & " not found")
            Return vField
        End If
        Return oItems(CInt(pIndex))
    End Function

    Friend Sub Add(ByVal pName As String, ByVal pValue As Object)
        oItems.Add(New Field With {.Name = pName, .Value = pValue})
    End Sub
End Class

Public Class Field
    Public Property Name As String
    Public Property Value As Object
End Class
