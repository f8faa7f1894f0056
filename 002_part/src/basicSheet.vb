''' <summary>
''' Holds the state that each sheet-import object shares: the source file and sheet name, the
''' sheet's rows as a DataTable, a display form, and a result flag with a code and message. Each
''' property reads or writes its private field directly, with no checks. Nothing is filled in until
''' a caller assigns it: strings and objects start as Nothing, and Result starts as False.
''' </summary>
Public Class basicSheet

    Private _FileName As String
    Private _SheetName As String
    ''' <summary>
    ''' Keeps a reference to the caller's table rather than a copy, so changes made through Data are
    ''' changes to that same DataTable.
    ''' </summary>
    Private _Data As DataTable
    Private _frmDisplay As frmDisplayExcelData
    ''' <summary>
    ''' Stays False until someone sets it, so an unset result reads the same as a failure.
    ''' </summary>
    Private _Result As Boolean
    Private _ResultCode As String
    Private _ResultMsg As String

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property


    Public Property SheetName() As String
        Get
            Return _SheetName
        End Get
        Set(ByVal value As String)
            _SheetName = value
        End Set
    End Property

    Public Property Data() As DataTable
        Get
            Return _Data
        End Get
        Set(ByVal value As DataTable)
            _Data = value
        End Set
    End Property

    Public Property frmDisplay() As frmDisplayExcelData
        Get
            Return _frmDisplay
        End Get
        Set(ByVal value As frmDisplayExcelData)
            _frmDisplay = value
        End Set
    End Property

    Public Property Result() As Boolean
        Get
            Return _Result
        End Get
        Set(ByVal value As Boolean)
            _Result = value
        End Set
    End Property

    Public Property ResultCode() As String
        Get
            Return _ResultCode
        End Get
        Set(ByVal value As String)
            _ResultCode = value
        End Set
    End Property

    Public Property ResultMsg() As String
        Get
            Return _ResultMsg
        End Get
        Set(ByVal value As String)
            _ResultMsg = value
        End Set
    End Property

End Class
