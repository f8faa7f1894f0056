' Stand-in for the ERP's DI API (SAPbobsCOM): user-defined objects, each a main table (OUDO) with
' child tables (UDO1) whose lines carry the record's Code and a LineId.

Public Class CompanyService
    Private ReadOnly oCompany As Company

    Friend Sub New(ByVal pCompany As Company)
        oCompany = pCompany
    End Sub

    Public Function GetGeneralService(ByVal pUdoCode As String) As GeneralService
        Return New GeneralService(oCompany, pUdoCode)
    End Function
End Class

Public Class GeneralService
    Private ReadOnly oCompany As Company
    Private ReadOnly oMainTable As String
    Private ReadOnly oChildTables As New List(Of String)

    Friend Sub New(ByVal pCompany As Company, ByVal pUdoCode As String)
        oCompany = pCompany
        oMainTable = CStr(pCompany.Command("SELECT TableName FROM OUDO WHERE Code=@p0", pUdoCode).ExecuteScalar())
        If oMainTable Is Nothing Then Throw New ArgumentException("UDO " & pUdoCode & " not found")
        Using vReader = pCompany.Command("SELECT TableName FROM UDO1 WHERE Code=@p0 ORDER BY SonNum", pUdoCode).ExecuteReader()
            While vReader.Read()
                oChildTables.Add(CStr(vReader(0)))
            End While
        End Using
    End Sub

    Public Function GetDataInterface(ByVal pType As GeneralServiceDataInterfaces) As Object
        If pType = GeneralServiceDataInterfaces.gsGeneralDataParams Then Return New GeneralDataParams
        Dim vData As New GeneralData(oCompany.NewRecord("@" & oMainTable))
        For Each vTable As String In oChildTables
            vData.Children(vTable) = New GeneralDataCollection(oCompany, vTable)
        Next
        Return vData
    End Function

    ''' <summary>
    ''' Writes the record and its lines, or nothing when one of them fails (such as a Code that
    ''' exists), and throws.
    ''' </summary>
    Public Sub Add(ByVal pData As GeneralData)
        ' Returns nothing, unlike the DI API, whose GeneralService.Add returns the
        ' GeneralDataParams of the added record.
        Write(pData, False)
    End Sub

    Public Sub Update(ByVal pData As GeneralData)
        Write(pData, True)
    End Sub

    Public Function GetByParams(ByVal pParams As GeneralDataParams) As GeneralData
        Dim vRecords = oCompany.ReadRecords("@" & oMainTable, pParams.GetProperty("Code"))
        If vRecords.Count = 0 Then Throw New KeyNotFoundException("No record " & pParams.GetProperty("Code") & " in " & oMainTable)
        Dim vData As New GeneralData(vRecords(0))
        For Each vTable As String In oChildTables
            vData.Children(vTable) = New GeneralDataCollection(oCompany, vTable)
            For Each vLine In oCompany.ReadRecords("@" & vTable, pParams.GetProperty("Code"))
                vData.Children(vTable).Lines.Add(New GeneralData(vLine))
            Next
        Next
        Return vData
    End Function

    Public Sub Delete(ByVal pParams As GeneralDataParams)
        DeleteLines(pParams.GetProperty("Code"))
        oCompany.Command("DELETE FROM " & Company.Quote("@" & oMainTable) & " WHERE Code=@p0", pParams.GetProperty("Code")).ExecuteNonQuery()
    End Sub

    Private Sub DeleteLines(ByVal pCode As Object)
        For Each vTable As String In oChildTables
            oCompany.Command("DELETE FROM " & Company.Quote("@" & vTable) & " WHERE Code=@p0", pCode).ExecuteNonQuery()
        Next
    End Sub

    ''' <summary>
    ''' The lines are written as they stand; a line without a LineId takes the next free one.
    ''' </summary>
    Private Sub Write(ByVal pData As GeneralData, ByVal pUpdate As Boolean)
        Dim vCode As Object = pData.GetProperty("Code")
        Using vTransaction = oCompany.Connection.BeginTransaction()
            If pUpdate Then
                Dim vSets = pData.Values.Keys.Select(Function(k, i) Company.Quote(k) & "=@p" & i)
                oCompany.Command("UPDATE " & Company.Quote("@" & oMainTable) & " SET " & String.Join(",", vSets) & " WHERE Code=@p" & pData.Values.Count, pData.Values.Values.Concat({vCode}).ToArray()).ExecuteNonQuery()
                DeleteLines(vCode)
            Else
                oCompany.Insert("@" & oMainTable, pData.Values)
            End If
            For Each vChild In pData.Children
                Dim vLineId As Integer = vChild.Value.Lines.Select(Function(l) CInt(l.GetProperty("LineId"))).DefaultIfEmpty(0).Max()
                For Each vLine As GeneralData In vChild.Value.Lines
                    vLine.SetProperty("Code", vCode)
                    If CInt(vLine.GetProperty("LineId")) = 0 Then
                        vLineId += 1
                        vLine.SetProperty("LineId", vLineId)
                    End If
                    oCompany.Insert("@" & vChild.Key, vLine.Values)
                Next
            Next
            vTransaction.Commit()
        End Using
    End Sub
End Class

Public Class GeneralData
    Friend ReadOnly Values As Dictionary(Of String, Object)
    Friend ReadOnly Children As New Dictionary(Of String, GeneralDataCollection)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal pValues As Dictionary(Of String, Object))
        Values = pValues
    End Sub

    ''' <summary>
    ''' A new record holds 0 for integer columns and "" for the others; an unknown name throws.
    ''' </summary>
    Public Function GetProperty(ByVal pName As String) As Object
        If Not Values.ContainsKey(pName) Then Throw New ArgumentException("Property " & pName & " not found")
        Return Values(pName)
    End Function

    Public Sub SetProperty(ByVal pName As String, ByVal pValue As Object)
        GetProperty(pName)
        Values(pName) = pValue
    End Sub

    Public Function Child(ByVal pTableName As String) As GeneralDataCollection
        If Not Children.ContainsKey(pTableName) Then Throw New ArgumentException("Child table " & pTableName & " not found")
        Return Children(pTableName)
    End Function
End Class

Public Class GeneralDataCollection
    Private ReadOnly oCompany As Company
    Private ReadOnly oTable As String
    Friend ReadOnly Lines As New List(Of GeneralData)

    Friend Sub New(ByVal pCompany As Company, ByVal pTable As String)
        oCompany = pCompany
        oTable = pTable
    End Sub

    Public Function Add() As GeneralData
        Dim vLine As New GeneralData(oCompany.NewRecord("@" & oTable))
        Lines.Add(vLine)
        Return vLine
    End Function

    Public ReadOnly Property Count As Integer
        Get
            Return Lines.Count
        End Get
    End Property

    Public Function Item(ByVal pIndex As Integer) As GeneralData
        Return Lines(pIndex)
    End Function

    Public Sub Remove(ByVal pIndex As Integer)
        Lines.RemoveAt(pIndex)
    End Sub
End Class

Public Class GeneralDataParams
    Private ReadOnly oValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    Public Sub SetProperty(ByVal pName As String, ByVal pValue As Object)
        oValues(pName) = pValue
    End Sub

    Friend Function GetProperty(ByVal pName As String) As Object
        Return oValues(pName)
    End Function
End Class
