' Stand-in for the ERP's DI API (SAPbobsCOM): the company connection. It opens the SQLite file
' <CompanyDB>.db in the folder named by Server; user name, password, SLD and licence server are
' kept as given, since sign-in is not rebuilt.
Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' Keeps one SQLite connection that Recordset, GeneralService and UserTable reuse through Command,
''' NewRecord, ReadRecords and Insert, so Connect must succeed before any of them runs SQL. A failed
''' Connect drops the connection and stores the exception's HResult and message for the GetLastError
''' members.
''' </summary>
Public Class Company
    Public Property SLDServer As String
    Public Property Server As String
    Public Property CompanyDB As String
    Public Property DbServerType As BoDataServerTypes
    Public Property DbUserName As String
    Public Property DbPassword As String
    Public Property UserName As String
    Public Property Password As String
    Public Property language As BoSuppLangs
    Public Property LicenseServer As String

    Friend Connection As SqliteConnection
    Private _ErrorCode As Integer
    Private _ErrorDescription As String = ""

    ''' <summary>
    ''' Returns 0, or the error code that GetLastError then gives with its message.
    ''' </summary>
    Public Function Connect() As Integer
        Try
            Dim vFile As String = Path.Combine(Server, CompanyDB & ".db")
            If Not File.Exists(vFile) Then Throw New FileNotFoundException("Company database " & CompanyDB & " not found in " & Server)
            Connection = New SqliteConnection("Data Source=" & vFile)
            Connection.Open()
            Return 0
        Catch ex As Exception
            Connection = Nothing
            Return SetError(ex)
        End Try
    End Function

    Public Sub Disconnect()
        If Connection IsNot Nothing Then Connection.Close()
        Connection = Nothing
    End Sub

    Public ReadOnly Property Connected As Boolean
        Get
            Return Connection IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property CompanyName As String
        Get
            Return CStr(Command("SELECT CompanyName FROM CompanyInfo").ExecuteScalar())
        End Get
    End Property

    Public Sub GetLastError(ByRef pErrCode As Integer, ByRef pErrMsg As String)
        pErrCode = _ErrorCode
        pErrMsg = _ErrorDescription
    End Sub

    Public Function GetLastErrorCode() As Integer
        Return _ErrorCode
    End Function

    Public Function GetLastErrorDescription() As String
        Return _ErrorDescription
    End Function

    ''' <summary>
    ''' Returns a Recordset whatever pType is, unlike the DI API, where the object type decides
    ''' which business object is created.
    ''' </summary>
    Public Function GetBusinessObject(ByVal pType As BoObjectTypes) As Object
        Return New Recordset(Me)
    End Function

    Public Function GetCompanyService() As CompanyService
        Return New CompanyService(Me)
    End Function

    Public ReadOnly Property UserTables As UserTables
        Get
            Return New UserTables(Me)
        End Get
    End Property

    ''' <summary>
    ''' Keeps the exception's HResult and message as the last error and returns the code.
    ''' </summary>
    Friend Function SetError(ByVal pEx As Exception) As Integer
        _ErrorCode = pEx.HResult
        _ErrorDescription = pEx.Message
        Return _ErrorCode
    End Function

    ''' <summary>
    ''' The values become the parameters @p0, @p1... of the SQL.
    ''' </summary>
    Friend Function Command(ByVal pSql As String, ByVal ParamArray pValues() As Object) As SqliteCommand
        Dim vCommand As New SqliteCommand(pSql, Connection)
        For i As Integer = 0 To pValues.Length - 1
            vCommand.Parameters.AddWithValue("@p" & i, pValues(i))
        Next
        Return vCommand
    End Function

    Friend Shared Function Quote(ByVal pName As String) As String
        Return """" & pName.Replace("""", """""") & """"
    End Function

    ''' <summary>
    ''' One entry per column of the table: 0 for integer columns, "" for the others.
    ''' </summary>
    Friend Function NewRecord(ByVal pTable As String) As Dictionary(Of String, Object)
        Dim vRecord As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Using vReader = Command("PRAGMA table_info(" & Quote(pTable) & ")").ExecuteReader()
            While vReader.Read()
                vRecord(CStr(vReader("name"))) = If(CStr(vReader("type")).ToUpper.Contains("INT"), CObj(0), "")
            End While
        End Using
        If vRecord.Count = 0 Then Throw New ArgumentException("Table " & pTable & " does not exist")
        Return vRecord
    End Function

    Friend Function ReadRecords(ByVal pTable As String, ByVal pCode As Object) As List(Of Dictionary(Of String, Object))
        Dim vRecords As New List(Of Dictionary(Of String, Object))
        Using vReader = Command("SELECT * FROM " & Quote(pTable) & " WHERE Code=@p0", pCode).ExecuteReader()
            While vReader.Read()
                Dim vRecord As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For i As Integer = 0 To vReader.FieldCount - 1
                    vRecord(vReader.GetName(i)) = vReader.GetValue(i)
                Next
                vRecords.Add(vRecord)
            End While
        End Using
        Return vRecords
    End Function

    Friend Sub Insert(ByVal pTable As String, ByVal pRecord As Dictionary(Of String, Object))
        Dim vNames As New List(Of String)
        Dim vParams As New List(Of String)
        For Each vName As String In pRecord.Keys
            vNames.Add(Quote(vName))
            vParams.Add("@p" & vParams.Count)
        Next
        Command("INSERT INTO " & Quote(pTable) & " (" & String.Join(",", vNames) & ") VALUES (" & String.Join(",", vParams) & ")", pRecord.Values.ToArray()).ExecuteNonQuery()
    End Sub
End Class
