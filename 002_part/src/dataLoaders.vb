Imports System.Data.SqlClient
Imports SAPbobsCOM

Public Class dataLoaders

    ''' <summary>
    ''' Returns one row per OUDO entry, with Code and Name held as String columns.
    ''' </summary>
    Function LoadUdos() As DataTable
        Dim mDt As DataTable
        Dim mDr As DataRow
        Dim rs As Recordset = Nothing

        mDt = New DataTable()

        Try
            mDt.Columns.Add("Code")
            mDt.Columns.Add("Name")

            rs = mainModule.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)


            Dim sqlStr As String
            If mainModule.oCompany.DbServerType = BoDataServerTypes.dst_HANADB Then
                sqlStr = "SELECT ""Code"", ""Name"" FROM ""OUDO"""
            Else
                sqlStr = "SELECT Code, Name FROM OUDO"
            End If


            rs.DoQuery(sqlStr)


            While Not rs.EoF
                mDr = mDt.Rows.Add()
                mDr.Item("Code") = rs.Fields.Item("Code").Value
                mDr.Item("Name") = rs.Fields.Item("Name").Value

                rs.MoveNext()
            End While

            Return mDt
        Catch ex As Exception
            Log.LogError("LoadUdos", ex)
            Return mDt
        Finally
            ' Runs on success and on failure, so the recordset is released either way; only a COM
            ' object has a reference to release.
            Util_ReleaseObject(rs)
        End Try
    End Function

    Function LoadUdoChildTables(pUdoCode As String) As DataTable
        Dim mDt As DataTable
        Dim mDr As DataRow
        Dim rs As Recordset = Nothing

        mDt = New DataTable()


        Try
            mDt.Columns.Add("TableName")
            mDt.Columns.Add("DBTableName")

            rs = mainModule.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)

            ' Doubling single quotes keeps a code such as A'B inside the literal as 'A''B'; the
            ' value is pasted into the SQL text twice.
            Dim vUdoCode As String = Replace(pUdoCode, "'", "''")

            Dim sqlStr As String
            If mainModule.oCompany.DbServerType = BoDataServerTypes.dst_HANADB Then
                ' The first UNION branch gives one row shown as --None-- whose DBTableName is the
                ' UDO's own table from OUDO, with SonNum -1 so ORDER BY puts it ahead of UDO1
                ' child rows with higher SonNum, which follow in SonNum order; an unknown code
                ' gives no rows.
                sqlStr = "SELECT ""TableName"", ""DBTableName"" FROM (SELECT '--None--'as ""TableName"", ""TableName"" as ""DBTableName"", -1 as ""SonNum"" FROM ""OUDO"" WHERE ""Code""='" & vUdoCode & "' UNION SELECT ""TableName"", ""TableName"" as ""DBTableName"", ""SonNum"" FROM ""UDO1"" WHERE ""Code""='" & vUdoCode & "') AS Data Order By ""SonNum"""
            Else
                sqlStr = "SELECT TableName, DBTableName FROM (SELECT '--None--'as TableName, TableName as DBTableName, -1 as SonNum FROM OUDO WHERE Code='" & vUdoCode & "' UNION SELECT TableName, TableName as DBTableName, SonNum FROM UDO1 WHERE Code='" & vUdoCode & "') AS Data Order By SonNum"
            End If

            rs.DoQuery(sqlStr)


            While Not rs.EoF
                mDr = mDt.Rows.Add()
                mDr.Item("TableName") = rs.Fields.Item("TableName").Value
                mDr.Item("DBTableName") = rs.Fields.Item("DBTableName").Value

                rs.MoveNext()
            End While

            Return mDt
        Catch ex As Exception
            Log.LogError("LoadUdoChildTables", ex)
            Return mDt
        Finally
            Util_ReleaseObject(rs)
        End Try
    End Function

    Function LoadTableData(pTableName As String) As DataTable
        Dim mDt As DataTable
        Dim mDr As DataRow
        Dim rs As Recordset = Nothing

        mDt = New DataTable()

        Try
            rs = mainModule.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)


            Dim sqlStr As String
            If mainModule.oCompany.DbServerType = BoDataServerTypes.dst_HANADB Then
                sqlStr = "SELECT * FROM ""@" & Replace(pTableName, """", """""") & """"
            Else
                sqlStr = "SELECT * FROM [@" & Replace(pTableName, "]", "]]") & "]"
            End If

            rs.DoQuery(sqlStr)

            Dim vFieldName As String
            Dim i As Integer


            ' Columns are built from the recordset's fields, so they exist only once DoQuery has
            ' succeeded; Columns.Add with just a name makes String columns.
            For i = 0 To rs.Fields.Count - 1
                mDt.Columns.Add(rs.Fields.Item(i).Name)
            Next

            While Not rs.EoF
                mDr = mDt.Rows.Add()
                For i = 0 To rs.Fields.Count - 1
                    vFieldName = rs.Fields.Item(i).Name
                    mDr.Item(vFieldName) = rs.Fields.Item(vFieldName).Value
                Next

                rs.MoveNext()
            End While

            Return mDt
        Catch ex As Exception
            Log.LogError("LoadTableData", ex)
            Return mDt
        Finally
            Util_ReleaseObject(rs)
        End Try
    End Function

    ''' <summary>
    ''' Lists OUTB rows filtered to ObjectType 0, returning their TableName and Descr.
    ''' </summary>
    Function LoadUdts() As DataTable
        Dim mDt As DataTable
        Dim mDr As DataRow
        Dim rs As Recordset = Nothing

        mDt = New DataTable()


        Try
            mDt.Columns.Add("TableName")
            mDt.Columns.Add("Descr")

            rs = mainModule.oCompany.GetBusinessObject(BoObjectTypes.BoRecordset)


            Dim sqlStr As String
            If mainModule.oCompany.DbServerType = BoDataServerTypes.dst_HANADB Then
                sqlStr = "SELECT ""TableName"", ""Descr"" FROM ""OUTB"" WHERE ""ObjectType""=0"
            Else
                sqlStr = "SELECT TableName, Descr FROM OUTB WHERE ObjectType=0"
            End If


            rs.DoQuery(sqlStr)


            While Not rs.EoF
                mDr = mDt.Rows.Add()
                mDr.Item("TableName") = rs.Fields.Item("TableName").Value
                mDr.Item("Descr") = rs.Fields.Item("Descr").Value

                rs.MoveNext()
            End While

            Return mDt
        Catch ex As Exception
            Log.LogError("LoadUdts", ex)
            Return mDt
        Finally
            Util_ReleaseObject(rs)
        End Try
    End Function

End Class
