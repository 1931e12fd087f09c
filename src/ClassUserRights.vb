Imports Microsoft.VisualBasic

''' <summary>
''' Holds eight independent permission flags, each a read/write Boolean property backed by its own
''' private field. The properties do no validation and have no side effects, and setting one flag
''' never changes another.
''' </summary>
Public Class ClassUserRights
    ''' <summary>
    ''' All backing fields start as False because Boolean fields default to False, so a fresh
    ''' instance grants no permission until each flag is set explicitly.
    ''' </summary>
    Private bView As Boolean
    Private bAdd As Boolean
    Private bEdit As Boolean
    Private bDelete As Boolean
    Private bMail As Boolean
    Private bPrint As Boolean
    Private bExportToWord As Boolean
    Private bExportToExcel As Boolean

#Region "Property"

    Public Property View() As Boolean
        Get
            Return bView
        End Get
        Set(ByVal Value As Boolean)
            bView = Value
        End Set
    End Property

    Public Property Add() As Boolean
        Get
            Return bAdd
        End Get
        Set(ByVal Value As Boolean)
            bAdd = Value
        End Set
    End Property

    Public Property Edit() As Boolean
        Get
            Return bEdit
        End Get
        Set(ByVal Value As Boolean)
            bEdit = Value
        End Set
    End Property

    Public Property Delete() As Boolean
        Get
            Return bDelete
        End Get
        Set(ByVal Value As Boolean)
            bDelete = Value
        End Set
    End Property

    ''' <summary>
    ''' Mail follows the same plain get/set pattern as the other flags; only the parameter name
    ''' differs.
    ''' </summary>
    Public Property Mail() As Boolean
        Get
            Return bMail
        End Get
        Set(ByVal value As Boolean)
            bMail = value
        End Set
    End Property

    Public Property Print() As Boolean
        Get
            Return bPrint
        End Get
        Set(ByVal Value As Boolean)
            bPrint = Value
        End Set
    End Property

    Public Property ExportToWord() As Boolean
        Get
            Return bExportToWord
        End Get
        Set(ByVal Value As Boolean)
            bExportToWord = Value
        End Set
    End Property

    Public Property ExportToExcel() As Boolean
        Get
            Return bExportToExcel
        End Get
        Set(ByVal Value As Boolean)
            bExportToExcel = Value
        End Set
    End Property

    ''' <summary>
    ''' The empty constructor leaves every flag at its default of False; callers assign the
    ''' properties they need after construction.
    ''' </summary>
    Public Sub New()

    End Sub

#End Region

End Class
