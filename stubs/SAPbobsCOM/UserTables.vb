' Stand-in for the ERP's DI API (SAPbobsCOM): user-defined tables, each over the table "@name".

Public Class UserTables
    Private ReadOnly oCompany As Company

    Friend Sub New(ByVal pCompany As Company)
        oCompany = pCompany
    End Sub

    Public Function Item(ByVal pTableName As String) As UserTable
        Return New UserTable(oCompany, "@" & pTableName)
    End Function
End Class

Public Class UserTable
    Private ReadOnly oCompany As Company
    Private ReadOnly oTable As String
    Private ReadOnly oUserFields As New UserFields

    Public Property Code As String
    Public Property Name As String

    Friend Sub New(ByVal pCompany As Company, ByVal pTable As String)
        oCompany = pCompany
        oTable = pTable
        For Each vColumn In pCompany.NewRecord(pTable)
            If vColumn.Key <> "Code" And vColumn.Key <> "Name" Then oUserFields.Fields.Add(vColumn.Key, vColumn.Value)
        Next
    End Sub

    Public ReadOnly Property UserFields As UserFields
        Get
            Return oUserFields
        End Get
    End Property

    ''' <summary>
    ''' Returns 0, or the error code with the last error set (for example a Code that exists).
    ''' </summary>
    Public Function Add() As Integer
        Try
            Dim vRecord As New Dictionary(Of String, Object) From {{"Code", Code}, {"Name", Name}}
            For i As Integer = 0 To oUserFields.Fields.Count - 1
                vRecord(oUserFields.Fields.Item(i).Name) = oUserFields.Fields.Item(i).Value
            Next
            oCompany.Insert(oTable, vRecord)
            Return 0
        Catch ex As Exception
            Return oCompany.SetError(ex)
        End Try
    End Function

    Public Function GetByKey(ByVal pCode As String) As Boolean
        Dim vRecords = oCompany.ReadRecords(oTable, pCode)
        If vRecords.Count = 0 Then
            oCompany.SetError(New KeyNotFoundException("No record " & pCode & " in " & oTable))
            Return False
        End If
        Code = CStr(vRecords(0)("Code"))
        Name = If(IsDBNull(vRecords(0)("Name")), "", CStr(vRecords(0)("Name")))
        For i As Integer = 0 To oUserFields.Fields.Count - 1
            oUserFields.Fields.Item(i).Value = vRecords(0)(oUserFields.Fields.Item(i).Name)
        Next
        Return True
    End Function

    Public Function Remove() As Integer
        Try
            ' This stub deletes whichever row has the current Code, even if Code was only assigned
            ' and never loaded, whereas the DI API's Remove works on the record that GetByKey
            ' loaded.
            oCompany.Command("DELETE FROM " & Company.Quote(oTable) & " WHERE Code=@p0", Code).ExecuteNonQuery()
            Return 0
        Catch ex As Exception
            Return oCompany.SetError(ex)
        End Try
    End Function
End Class

Public Class UserFields
    Public ReadOnly Property Fields As New Fields
End Class
