''' <summary>
''' Holds one formula conversion record, plus a wrapper for a single name. A ReportItem starts with
''' localized "unknown" texts, a "success" comment and converted set to True, so only the fields
''' that differ need setting. The cell starts as Nothing. ReportItem_WrongName only stores a name,
''' which is empty by default.
''' </summary>
Public Class ReportItem

    Private worksheetName As String = Localization.GetLS("unknown")
    Private cellName As String
    Private oldf As String = Localization.GetLS("unknown")
    Private newf As String = Localization.GetLS("unknown")
    Private isconv As Boolean = True
    Private comm As String = Localization.GetLS("success")

    ''' <summary>
    ''' reportForm binds its grid columns to these properties by name, so renaming a property
    ''' empties its column.
    ''' </summary>
    Public Property worksheet() As String
        Get
            Return worksheetName
        End Get
        Set(ByVal value As String)
            worksheetName = value
        End Set
    End Property
    Public Property cell() As String
        Get
            Return cellName
        End Get
        Set(ByVal value As String)
            cellName = value
        End Set
    End Property
    Public Property oldformula() As String
        Get
            Return oldf
        End Get
        Set(ByVal value As String)
            oldf = value
        End Set
    End Property
    Public Property newformula() As String
        Get
            Return newf
        End Get
        Set(ByVal value As String)
            newf = value
        End Set
    End Property
    Public Property comment() As String
        Get
            Return comm
        End Get
        Set(ByVal value As String)
            comm = value
        End Set
    End Property
    ''' <summary>
    ''' Has no grid column. It starts True, matching the default "success" comment.
    ''' </summary>
    Public Property converted() As Boolean
        Get
            Return isconv
        End Get
        Set(ByVal value As Boolean)
            isconv = value
        End Set
    End Property
End Class

Public Class ReportItem_WrongName
    Private Name As String
    Public Sub New()
        Me.Name = ""
    End Sub
    Public Sub New(ByVal NameArg As String)
        Me.Name = NameArg
    End Sub
End Class
