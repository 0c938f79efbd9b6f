' Models a conditional order as a tree node: each node owns a clsCondOrdProp with its values, an
' observable list of sub-orders and a back-reference to its parent, and caches its depth from that
' reference. Marking walks down a subtree for copy and paste, route marking walks up toward the
' root, and copies are built recursively, either with fresh tree IDs or pasted under an existing
' node. Calc starts a profit-and-loss walk that handles each parent before its children, carrying
' running position, average price and cumulative P&L down the tree.
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Collections.ObjectModel

Public Class clsConditionalOrder

    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _markedRoot As Boolean
    Private _marked As Boolean
    Private _lockPaste As Boolean

    ''' <summary>
    ''' Every node starts with an empty ObservableCollectionEx, which the SubOrders setter requires,
    ''' and its own property object.
    ''' </summary>
    Public Sub New()
        SubOrders = New ObservableCollectionEx(Of clsConditionalOrder)
        CondOrderProp = New clsCondOrdProp
    End Sub

    ''' <summary>
    ''' Removes this node from its parent's list but leaves its Parent reference set; a node with no
    ''' parent is left unchanged.
    ''' </summary>
    Public Sub DeleteMe()
        If Parent IsNot Nothing Then Parent.SubOrders.Remove(Me)
    End Sub

    ''' <summary>
    ''' Only a Requested or Confirmed order can start a mark; it becomes the marked root and every
    ''' descendant is marked regardless of its status, otherwise nothing changes and False is
    ''' returned.
    ''' </summary>
    Public Function Mark() As Boolean
        If CondOrderProp.Status = OrdStatus.Requested Or CondOrderProp.Status = OrdStatus.Confirmed Then
            CondOrderProp.Marked = True
            CondOrderProp.MarkedRoot = True
            MarkChilds()
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub MarkChilds()
        For Each S In SubOrders
            S.CondOrderProp.Marked = True
            S.MarkChilds()
        Next
    End Sub

    ''' <summary>
    ''' Clears all three flags on this node and on every descendant, including LockPaste, which Mark
    ''' never sets.
    ''' </summary>
    Public Sub Unmark()
        CondOrderProp.Marked = False
        CondOrderProp.MarkedRoot = False
        CondOrderProp.LockPaste = False

        UnmarkChilds()
    End Sub

    Private Sub UnmarkChilds()
        For Each S In SubOrders
            S.CondOrderProp.Marked = False
            S.CondOrderProp.MarkedRoot = False
            S.CondOrderProp.LockPaste = False

            S.UnmarkChilds()
        Next
    End Sub

    ''' <summary>
    ''' Marks every ancestor up to the root but not this node itself, stopping at the node that has
    ''' no parent.
    ''' </summary>
    Public Sub PLRouteMark()
        Try
            If Parent Is Nothing Then Exit Sub
            Parent.CondOrderProp.PLRouteMarked = True
            Parent.PLRouteMark()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Clears the route flag only downward, so calling it on the root clears a route that was
    ''' marked from any descendant.
    ''' </summary>
    Public Sub RouteUnmark()
        CondOrderProp.PLRouteMarked = False
        RouteUnmarkChilds()
    End Sub

    Private Sub RouteUnmarkChilds()
        For Each S In SubOrders
            S.CondOrderProp.PLRouteMarked = False
            S.RouteUnmarkChilds()
        Next
    End Sub


    ''' <summary>
    ''' The root's signed position is its OrdBuySell value times Count and its average is Price1;
    ''' the root's own PL and TotalPL are not recomputed here.
    ''' </summary>
    Public Sub Calc()
        CondOrderProp.TotalCount = CondOrderProp.OrdBuySell * CondOrderProp.Count
        CondOrderProp.AvgPrice = CondOrderProp.Price1
        CalculatePL()
    End Sub

    ''' <summary>
    ''' Walks sub-orders depth-first, finishing each child before its own children so that they read
    ''' their parent's fresh results. For the same instrument, the child's signed quantity is added
    ''' to the parent's position: reaching zero closes it, a sign flip realises P&amp;L, and
    ''' otherwise the average is blended. Example: a parent at 10 @ 100 and a child adding 10 @ 110
    ''' give a position of 20, an average of (1000 + 1100) / 20 = 105 and a PL of (110 - 105) × 20 =
    ''' 100.
    ''' </summary>
    Private Sub CalculatePL()
        Try
            For Each S In SubOrders
                ' A sub-order with no parent has Level 0 and takes its unsigned Count as its
                ' position.
                If S.Level = 0 Then
                    S.CondOrderProp.TotalCount = S.CondOrderProp.Count
                    S.CondOrderProp.AvgPrice = S.CondOrderProp.Price1
                Else
                    If S.Parent Is Nothing Then Continue For
                    Dim intTotalCount As Double = S.Parent.CondOrderProp.TotalCount + S.CondOrderProp.OrdBuySell * S.CondOrderProp.Count

                    If S.CondOrderProp.Instrument Is Nothing Or S.Parent.CondOrderProp.Instrument Is Nothing Then
                        Continue For
                    End If
                    If S.CondOrderProp.Instrument.DispCode = S.Parent.CondOrderProp.Instrument.DispCode Then

                        ' Flat after this order: a parent position of 10 with Price1 100 and a
                        ' child signed quantity of -10 at 105 give a PL of (105 - 100) × 10 = 50,
                        ' which is added into TotalPL before PL is zeroed; this case uses the
                        ' parent's Price1, not its AvgPrice.
                        If intTotalCount = 0 Then
                            S.CondOrderProp.PL = Math.Round((S.CondOrderProp.Price1 - S.Parent.CondOrderProp.Price1) * S.Parent.CondOrderProp.TotalCount, 2)
                            S.CondOrderProp.TotalCount = 0
                            S.CondOrderProp.AvgPrice = 0

                            S.CondOrderProp.TotalPL = S.Parent.CondOrderProp.TotalPL + S.CondOrderProp.PL
                            S.CondOrderProp.PL = 0
                        Else
                            ' Reversal: a parent at 10 @ 100 and a child at -15 @ 110 give a
                            ' position of -5; a PL of (110 - 100) × 10 = 100 is realised on the
                            ' old position, the new average is 110, and the parent's open PL is
                            ' swapped out of the running TotalPL.
                            If Math.Sign(intTotalCount) * Math.Sign(S.Parent.CondOrderProp.TotalCount) < 0 Then
                                S.CondOrderProp.PL = Math.Round((S.CondOrderProp.Price1 - S.Parent.CondOrderProp.AvgPrice) * S.Parent.CondOrderProp.TotalCount, 2)
                                S.CondOrderProp.AvgPrice = S.CondOrderProp.Price1
                                S.CondOrderProp.TotalCount = intTotalCount
                                S.CondOrderProp.TotalPL = S.Parent.CondOrderProp.TotalPL + S.CondOrderProp.PL - S.Parent.CondOrderProp.PL
                                S.CondOrderProp.PL = 0

                            Else
                                S.CondOrderProp.TotalCount = intTotalCount
                                S.CondOrderProp.AvgPrice = (S.Parent.CondOrderProp.TotalCount * S.Parent.CondOrderProp.AvgPrice + S.CondOrderProp.OrdBuySell * S.CondOrderProp.Count * S.CondOrderProp.Price1) / intTotalCount
                                S.CondOrderProp.PL = Math.Round((S.CondOrderProp.Price1 - S.CondOrderProp.AvgPrice) * S.CondOrderProp.TotalCount, 2)
                                S.CondOrderProp.TotalPL = S.Parent.CondOrderProp.TotalPL + S.CondOrderProp.PL - S.Parent.CondOrderProp.PL
                            End If
                        End If

                    Else
                        ' A different instrument opens a new position at this order's signed
                        ' quantity and price, leaving PL and TotalPL unchanged.
                        S.CondOrderProp.TotalCount = S.CondOrderProp.OrdBuySell * S.CondOrderProp.Count
                        S.CondOrderProp.AvgPrice = S.CondOrderProp.Price1

                    End If
                    S.CalculatePL()
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends a deep copy of order's subtree under this node; Parent is set before the copy is
    ''' added, so its Level is measured from here, and no new tree IDs are assigned, unlike
    ''' GetACopy.
    ''' </summary>
    Public Sub PasteCopyOfOrder(order As clsConditionalOrder)
        Dim subCondOrd As New clsConditionalOrder
        subCondOrd.CondOrderProp = order.CondOrderProp.Clone
        subCondOrd.Parent = Me
        SubOrders.Add(subCondOrd)

        For Each child In order.SubOrders
            subCondOrd.PasteCopyOfOrder(child)
        Next
    End Sub


    Public Property CondOrderProp As clsCondOrdProp

    Private _SubOrders As ObservableCollectionEx(Of clsConditionalOrder)
    ''' <summary>
    ''' The setter casts to ObservableCollectionEx, so assigning a plain ObservableCollection throws
    ''' InvalidCastException.
    ''' </summary>
    Public Property SubOrders As ObservableCollection(Of clsConditionalOrder)
        Get
            Return _SubOrders
        End Get
        Set(value As ObservableCollection(Of clsConditionalOrder))
            _SubOrders = CType(value, ObservableCollectionEx(Of clsConditionalOrder))
        End Set
    End Property

    Private _Parent As clsConditionalOrder
    ''' <summary>
    ''' Setting Parent recomputes only this node's Level from the current chain of ancestors;
    ''' descendants keep their cached levels until RefreshLevel(True) is called.
    ''' </summary>
    Public Property Parent As clsConditionalOrder
        Get
            Return _Parent
        End Get
        Set(value As clsConditionalOrder)
            _Parent = value
            _level = GetCondOrderLevel(Me)
        End Set
    End Property

    ''' <summary>
    ''' Copies this node unconditionally and, when onlyMarked is True, only the children whose
    ''' Marked flag is set, so an unmarked child's whole subtree is skipped; each copy gets a new
    ''' TreeID from GetReqID, and each child's ParentTreeID points at its copied parent.
    ''' </summary>
    Public Function GetACopy(onlyMarked As Boolean) As clsConditionalOrder

        Dim retCondOrd As New clsConditionalOrder
        retCondOrd.CondOrderProp = Me.CondOrderProp.Clone()
        Dim parentCondOrd As clsConditionalOrder = retCondOrd

        parentCondOrd.CondOrderProp.TreeID = Convert.ToInt64(GetReqID())

        For Each child As clsConditionalOrder In Me.SubOrders
            If (onlyMarked And Not child.CondOrderProp.Marked) Then
                Continue For
            End If
            Dim newChild = child.GetACopy(onlyMarked)
            parentCondOrd.SubOrders.Add(newChild)

            newChild.Parent = parentCondOrd
            newChild.CondOrderProp.ParentTreeID = parentCondOrd.CondOrderProp.TreeID
        Next

        Return parentCondOrd

    End Function


    ''' <summary>
    ''' Includes this node's own status, so a cancelled order reports True even when no ancestor is
    ''' cancelled.
    ''' </summary>
    Public ReadOnly Property HaveCanceledParent As Boolean
        Get
            Return CheckForCanceledParent(Me)
        End Get
    End Property
    Private Function CheckForCanceledParent(condOrd As clsConditionalOrder) As Boolean
        If condOrd.CondOrderProp.Status = OrdStatus.Cancelled Then Return True
        If condOrd.Parent Is Nothing Then
            Return False
        Else
            Return CheckForCanceledParent(condOrd.Parent)
        End If
    End Function

    Public ReadOnly Property Level As Integer
        Get
            Return _level
        End Get
    End Property
    Private _level As Integer

    Public Sub RefreshLevel(recursive As Boolean)
        'recursive update all level values when set existing
        Me._level = GetCondOrderLevel(Me)
        If (recursive) Then
            For Each child In SubOrders
                child.RefreshLevel(recursive)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Counts parent links up to the root, e.g. root, child and grandchild give 0, 1 and 2.
    ''' </summary>
    Private Function GetCondOrderLevel(_conOrd As clsConditionalOrder) As Integer
        'recursive level of conditional order
        If (_conOrd.Parent IsNot Nothing) Then
            Dim _level As Integer = GetCondOrderLevel(_conOrd.Parent)
            Return _level + 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' As in clsCondOrdProp, an exception thrown by a handler is caught, so the caller continues.
    ''' </summary>
    Public Sub OnPropertyChanged(ByVal name As String)
        Try
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Catch ex As Exception

        End Try

    End Sub

End Class
