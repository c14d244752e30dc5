' Node of a folder tree with lazy loading and three-state check boxes. Nodes built with a path
' start with a single dummynode child; setting isLoaded to True swaps it for one node per
' subfolder. Setting checkState pushes the value down to every loaded descendant through
' iterateRight. It then recomputes this node and each ancestor through iterateLeft, raising
' PropertyChanged at each node it touches.
Imports System
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.ComponentModel
Imports System.Windows

Public Class FolderView
    Implements INotifyPropertyChanged
    Private _fullpath As String
    Public _children As New ObservableCollection(Of FolderView)
    Private _isLoaded As Boolean
    Private _CustomfullName As String
    Public _checkState As Boolean? = False

    Private _Icon As String = "IMGRes/fp_blue.ico"

    Public Property Icon As String
        Get
            Return _Icon
        End Get
        Set(value As String)
            _Icon = value
        End Set
    End Property


    Public WriteOnly Property CustomfullName As String
        Set(value As String)
            _CustomfullName = value
        End Set
    End Property
    ''' <summary>
    ''' Set only by the constructor that takes a parent; a node without one ends the upward
    ''' recalculation in iterateLeft.
    ''' </summary>
    Private _parent As FolderView

    Public Property checkState() As Boolean?

        Set(ByVal value As Boolean?)
            Me._checkState = value
            Me.iterateRight()
            Me.iterateLeft()
        End Set

        Get
            Return _checkState
        End Get
    End Property

    Public Property isLoaded() As Boolean
        Set(val As Boolean)
            _isLoaded = val
            If val AndAlso _children.Count = 1 AndAlso TypeOf _children(0) Is dummynode Then
                _children.Clear()
                Try
                    For Each d As String In FileIO.FileSystem.GetDirectories(_fullpath)
                        Dim c As New FolderView(d, Me)
                        ' A new child inherits only a True state; a parent that is partly checked
                        ' or unchecked leaves its children False.
                        If _checkState Then
                            c.checkState = True
                        End If
                        _children.Add(c)
                    Next
                Catch ex As Exception

                End Try
            End If
        End Set
        Get
            Return _isLoaded
        End Get

    End Property


    Sub iterateRight()
        If _children.Count > 0 Then
            For Each c As FolderView In _children
                ' Writes the field rather than the property, so children don't each recalculate
                ' their parent while the parent is being set.
                c._checkState = _checkState

                c.iterateRight()
            Next
        End If
        NotifyPropertyChanged("checkstate")
    End Sub
    Sub iterateLeft()
        Dim count As Integer
        ' Example: under an unchecked parent, children True, False, True count 1 before the False
        ' child ends the loop, so the parent becomes Nothing. A child in the Nothing state can end
        ' the loop with count -1, which also gives Nothing.
        For Each c As FolderView In _children
            If c._checkState Then
                count += 1
            ElseIf Not checkState AndAlso count > 0 Then
                Exit For
            ElseIf IsNothing(c._checkState) Then
                count = -1
                Exit For
            End If
        Next
        ' All children checked gives True, some checked or any partial gives Nothing, and none
        ' gives False. A node with no children keeps the state it was given.
        If _children.Count = 0 Then
        ElseIf count = _children.Count Then
            _checkState = True
        ElseIf count > 0 Then
            _checkState = Nothing
        ElseIf count = -1 Then
            _checkState = Nothing
        Else
            _checkState = False
        End If

        If Not IsNothing(_parent) Then
            _parent.iterateLeft()
        End If
        NotifyPropertyChanged("checkstate")
    End Sub

    Public Property FullPath As String
        Get
            Return _fullpath
        End Get
        Set(value As String)
            _fullpath = value
        End Set
    End Property

    Public ReadOnly Property children As ObservableCollection(Of FolderView)
        Get
            Return _children
        End Get
    End Property

    Public ReadOnly Property FullName As String
        Get
            If Not IsNothing(_CustomfullName) Then
                Return _CustomfullName
            Else
                Return FileIO.FileSystem.GetName(_fullpath)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Root constructor: no parent is stored, and the dummynode gives the node one child until
    ''' isLoaded is set.
    ''' </summary>
    Public Sub New(fullpath As String)
        _fullpath = fullpath
        _children.Add(New dummynode)
    End Sub

    ''' <summary>
    ''' Leaves the path unset and adds no dummynode, so setting isLoaded reads no folders.
    ''' </summary>
    Public Sub New()
        _children = New ObservableCollection(Of FolderView)
    End Sub

    Public Sub New(fp As String, ByRef parent As FolderView)
        _children = New ObservableCollection(Of FolderView)
        _children.Add(New dummynode)
        Me._fullpath = fp
        _parent = parent
    End Sub

    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

    ''' <summary>
    ''' Placeholder child, recognized by its type in isLoaded when it is the only child.
    ''' </summary>
    Public Class dummynode
        Inherits FolderView

    End Class
