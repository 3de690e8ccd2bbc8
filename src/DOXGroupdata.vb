' Holds one group's settings as a plain property bag: three strings and four Boolean Copy flags.
' Each property reads and writes its own backing field directly, with no validation, defaults or
' change notification, so any code holding the object sees every change at once.
Imports MahApps.Metro.IconPacks
Imports ISH.XMLStructure
Imports DOX.Framework.Core
Imports System.Windows.Controls
Imports ISH.Wpf.Controls
Public Class DOXGroupdata
    Private _Name As String
    Private _Beschreibung As String
    ''' <summary>
    ''' GruppenTyp is free text, and nothing here restricts it to a set of values.
    ''' </summary>
    Private _GruppenTyp As String
    ''' <summary>
    ''' The four Copy flags only carry choices; nothing in this class acts on them, so the code that
    ''' reads the object decides what each flag triggers.
    ''' </summary>
    Private _CopyUser As Boolean
    Private _CopyAppspaces As Boolean
    Private _CopyCommands As Boolean
    Private _CopyHidAssigns As Boolean

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property Beschreibung As String
        Get
            Return _Beschreibung
        End Get
        Set(value As String)
            _Beschreibung = value
        End Set
    End Property

    Public Property GruppenTyp As String
        Get
            Return _GruppenTyp
        End Get
        Set(value As String)
            _GruppenTyp = value
        End Set
    End Property

    Public Property CopyUser As Boolean
        Get
            Return _CopyUser
        End Get
        Set(value As Boolean)
            _CopyUser = value
        End Set
    End Property

    Public Property CopyAppspaces As Boolean
        Get
            Return _CopyAppspaces
        End Get
        Set(value As Boolean)
            _CopyAppspaces = value
        End Set
    End Property

    Public Property CopyCommands As Boolean
        Get
            Return _CopyCommands
        End Get
        Set(value As Boolean)
            _CopyCommands = value
        End Set
    End Property

    Public Property CopyHidAssigns As Boolean
        Get
            Return _CopyHidAssigns
        End Get
        Set(value As Boolean)
            _CopyHidAssigns = value
        End Set
    End Property
End Class
