' Defines the tree node. Each DataItem links to its parent in the owning DataItemCollection
' through its Id and ParentId. Its kind picks a type icon, and its Ok/Error state picks a status
' icon. Every property setter raises PropertyChanged so bound controls refresh. Setting state
' walks up the tree through Owner by matching ParentId against Id: Error is pushed to every
' ancestor, while Ok is accepted only when all Children are Ok and is then pushed upward. The
' collection fills Owner through SetOwner, and other code fills Children through SetChildren.
Imports System
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Imaging

Public Enum itemTypeEnum
    Group = 0
    Station = 1
    ControlCircuit = 2
    HeatingCircuit = 3
End Enum

Public Enum stateEnum
    Ok = 0
    [Error] = 1
End Enum

Public Class DataItem
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Each instance loads its own images, and Img and TypeImg are pointed at one of these fields
    ''' rather than at a new image.
    ''' </summary>
    Public okImage As New BitmapImage(New Uri("Images/ok.png", UriKind.Relative))
    Public ErrorImage As New BitmapImage(New Uri("Images/warning.png", UriKind.Relative))

    Public GroupImage As New BitmapImage(New Uri("Images/group.png", UriKind.Relative))
    Public StationImage As New BitmapImage(New Uri("Images/station.png", UriKind.Relative))
    Public ControlCircuitImage As New BitmapImage(New Uri("Images/controlcircuit.png", UriKind.Relative))
    Public HeatingCircuitImage As New BitmapImage(New Uri("Images/heatingcircuit.png", UriKind.Relative))


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Private _imgSize As Integer
    Property imgSize() As Integer
        Get
            Return _imgSize
        End Get
        Set(ByVal value As Integer)
            _imgSize = value
            NotifyPropertyChanged("imgSize")
        End Set
    End Property


    ''' <summary>
    ''' state is set while Children is still Nothing, so the first Ok branch runs. Id is 0 at that
    ''' point, so no parent lookup happens and Img starts as okImage. Object initializer values such
    ''' as Id and ParentId are applied only after this constructor returns.
    ''' </summary>
    Public Sub New()
        imgSize = 22
        state = stateEnum.Ok
        ItemType = itemTypeEnum.Group
        Children = New ObservableCollection(Of DataItem)
    End Sub

    Private _Id As Integer
    Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(ByVal value As Integer)
            _Id = value
            NotifyPropertyChanged("Id")
        End Set
    End Property


    Private _ParentId As Integer
    Property ParentId() As Integer
        Get
            Return _ParentId
        End Get
        Set(ByVal value As Integer)
            _ParentId = value
            NotifyPropertyChanged("ParentId")
        End Set
    End Property


    Private _ItemType As itemTypeEnum
    Property ItemType() As itemTypeEnum
        Get
            Return _ItemType
        End Get
        Set(ByVal value As itemTypeEnum)
            _ItemType = value
            ' Each enum value maps to one icon, and the TypeImg setter raises its own change
            ' notice as well.
            If _ItemType = itemTypeEnum.Group Then
                TypeImg = GroupImage
            End If
            If _ItemType = itemTypeEnum.Station Then
                TypeImg = StationImage
            End If
            If _ItemType = itemTypeEnum.ControlCircuit Then
                TypeImg = ControlCircuitImage
            End If
            If _ItemType = itemTypeEnum.HeatingCircuit Then
                TypeImg = HeatingCircuitImage
            End If
            NotifyPropertyChanged("TypeImg")
            NotifyPropertyChanged("ItemType")
        End Set
    End Property


    Private _state As stateEnum
    Property state() As stateEnum
        Get
            Return _state
        End Get
        Set(ByVal value As stateEnum)
            ' Ok is accepted at once while Children is Nothing. Otherwise it is accepted only when
            ' every child is Ok; if any child is in Error, the call leaves the state unchanged.
            If value = stateEnum.Ok Then
                If Children Is Nothing Then
                    _state = stateEnum.Ok
                    NotifyPropertyChanged("state")
                    Img = okImage
                    ' Ids greater than zero look up their parent, so Id 0 (the root) stops the
                    ' upward walk.
                    If Id > 0 Then
                        Dim parents = (From f In Owner Where f.Id = ParentId).ToList
                        For Each item As DataItem In parents
                            item.state = stateEnum.Ok
                            item.NotifyPropertyChanged("state")
                        Next
                    End If
                    Exit Property
                End If
                ' An empty Children passes, since 0 Ok children equals a count of 0. Example:
                ' setting Station (Id 12, no children) to Ok makes it Ok and then asks SubGroup
                ' (Id 11) to become Ok. That succeeds only if all of SubGroup's children are now
                ' Ok, and the same check repeats up to Id 0.
                If ((From f In Children Where f.state = stateEnum.Ok).Count = Children.Count) Then
                    _state = stateEnum.Ok
                    NotifyPropertyChanged("state")
                    Img = okImage
                    If Id > 0 Then
                        Dim parents = (From f In Owner Where f.Id = ParentId).ToList
                        For Each item As DataItem In parents
                            item.state = stateEnum.Ok
                            item.NotifyPropertyChanged("state")
                        Next
                    End If
                End If
            Else
                ' Error needs no check of children: it is set and then forced onto each item in
                ' Owner whose Id equals ParentId. Example: Station 12 marks SubGroup 11, then
                ' Group 10, then RootItem 0, whose ParentId -1 matches nothing.
                Img = ErrorImage
                _state = stateEnum.Error
                NotifyPropertyChanged("state")
                If Owner IsNot Nothing Then
                    For Each item As DataItem In (From f In Owner Where f.Id = ParentId)
                        item.state = stateEnum.Error
                        item.NotifyPropertyChanged("state")
                    Next
                End If
            End If
        End Set
    End Property

    Private _Text As String
    Property Text() As String
        Get
            Return _Text
        End Get
        Set(ByVal value As String)
            _Text = value
            NotifyPropertyChanged("Text")
        End Set
    End Property

    Private _Img As BitmapImage
    Property Img() As BitmapImage
        Get
            Return _Img
        End Get
        Set(ByVal value As BitmapImage)
            _Img = value
            NotifyPropertyChanged("Img")
        End Set
    End Property

    Private _TypeImg As BitmapImage
    Property TypeImg() As BitmapImage
        Get
            Return _TypeImg
        End Get
        Set(ByVal value As BitmapImage)
            _TypeImg = value
            NotifyPropertyChanged("TypeImg")
        End Set

    End Property

    Private _Owner As DataItemCollection
    Property Owner() As DataItemCollection
        Get
            Return _Owner
        End Get
        Protected Set(ByVal value As DataItemCollection)
            _Owner = value
            NotifyPropertyChanged("Owner")
        End Set
    End Property

    Friend Sub SetOwner(ByVal collection As DataItemCollection)
        Owner = collection
    End Sub

    ''' <summary>
    ''' Replaces the items of Children with those of collection; Nothing, from a removed item, leaves it empty.
    ''' </summary>
    Friend Sub SetChildren(ByVal collection As ObservableCollection(Of DataItem))
        Children.Clear()
        If collection Is Nothing Then Exit Sub
        For Each item As DataItem In collection
            Children.Add(item)
        Next
    End Sub

    Private m_children As ObservableCollection(Of DataItem)
    Public Property Children() As ObservableCollection(Of DataItem)
        Get
            Return m_children
        End Get
        Set(ByVal value As ObservableCollection(Of DataItem))
            ' The change notice is raised only when a different collection instance is assigned.
            If m_children IsNot value Then
                m_children = value
                NotifyPropertyChanged("Children")
            End If
        End Set
    End Property

End Class
