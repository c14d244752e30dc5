' Holds a display name, a list of paths and two flags, loaded and checked, that only store what
' they are given.
Imports System
Imports System.Collections.Generic
Imports System.Runtime.CompilerServices

Public Class SpecialItem

    Public Sub New()
        paths = New List(Of String)
    End Sub

    ''' <summary>
    ''' Copies the given sequence into a new list, so later changes to the caller's collection don't
    ''' reach paths.
    ''' </summary>
    Public Sub New(paths As IEnumerable(Of String))
        Me.paths = New List(Of String)
        Me.paths.AddRange(paths)
    End Sub

    Private _FullName As String = ""

    Public Property FullName As String
        Get
            Return _FullName
        End Get
        Set(value As String)
            _FullName = value
        End Set
    End Property

    Public paths As New List(Of String)

    Private _isLoaded As Boolean

    Public Property isLoaded() As Boolean
        Set(val As Boolean)
            _isLoaded = val
        End Set
        Get
            Return _isLoaded
        End Get

    End Property

    Private _isChecked As Boolean = False

    Public Property isChecked() As Boolean
        Set(val As Boolean)
            _isChecked = val
        End Set
        Get
            Return _isChecked
        End Get

    End Property



End Class
