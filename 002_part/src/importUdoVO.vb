''' <summary>
''' Adds a UDO code and an array of child sheets to the sheet base. Each child is a udoChildVo,
''' which carries the full sheet state plus a child table name.
''' </summary>
Public Class importUdoVO
    Inherits basicSheet

    Private _UDOCode As String
    Public Property UDOCode() As String
        Get
            Return _UDOCode
        End Get
        Set(ByVal value As String)
            _UDOCode = value
        End Set
    End Property

    Private _Childs As udoChildVo()
    Public Property Childs() As udoChildVo()
        Get
            Return _Childs
        End Get
        Set(value As udoChildVo())
            _Childs = value
        End Set
    End Property

    ''' <summary>
    ''' Childs stays Nothing until it is assigned, so callers must check it before looping over it.
    ''' </summary>
    Public Sub New()
        _Childs = Nothing
    End Sub
End Class

Public Class udoChildVo
    Inherits basicSheet

    Private _ChildTable As String
    Public Property ChildTable() As String
        Get
            Return _ChildTable
        End Get
        Set(value As String)
            _ChildTable = value
        End Set
    End Property
End Class
