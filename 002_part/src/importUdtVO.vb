''' <summary>
''' Adds to the sheet base the name of the table the sheet belongs to.
''' </summary>
Public Class importUdtVO
    Inherits basicSheet

    Private _TableName As String
    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal value As String)
            _TableName = value
        End Set
    End Property

End Class
