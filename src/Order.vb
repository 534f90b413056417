Imports System.ComponentModel

''' <summary>
''' 委託單：dgvOrder 以 bindingOrder 顯示；屬性改變時發出 PropertyChanged，od_PropertyChanged 依 status 上色。
''' </summary>
Public Class Order
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' The string fields start as "", so a new Order never exposes Nothing through its string
    ''' properties.
    ''' </summary>
    Private _orderId As String = ""
    Private _bookId As String = ""
    Private _WEBID As String = ""
    Private _clientId As String = ""
    Private _instId As String = ""
    Private _side As String = ""
    Private _price As Decimal
    Private _vol As Integer
    Private _orderType As String = ""
    Private _status As String = ""
    Private _avgFilled As Decimal
    Private _filled As Integer
    Private _notes As String = ""
    Private _changeTime As String = ""

    Property orderId As String
        Get
            Return _orderId
        End Get
        Set(value As String)
            ' Each setter returns early on an unchanged value, so bound grids and PropertyChanged
            ' handlers run only on real changes. VB string = treats Nothing and "" as equal, so
            ' setting Nothing over "" does nothing.
            If value = _orderId Then Exit Property
            _orderId = value
            ' The name passed must match the property name exactly, or bound grid cells will not
            ' refresh.
            OnPropertyChanged("orderId")
        End Set
    End Property

    Property bookId As String
        Get
            Return _bookId
        End Get
        Set(value As String)
            If value = _bookId Then Exit Property
            _bookId = value
            OnPropertyChanged("bookId")
        End Set
    End Property

    Property WEBID As String
        Get
            Return _WEBID
        End Get
        Set(value As String)
            If value = _WEBID Then Exit Property
            _WEBID = value
            OnPropertyChanged("WEBID")
        End Set
    End Property

    Property clientId As String
        Get
            Return _clientId
        End Get
        Set(value As String)
            If value = _clientId Then Exit Property
            _clientId = value
            OnPropertyChanged("clientId")
        End Set
    End Property

    Property instId As String
        Get
            Return _instId
        End Get
        Set(value As String)
            If value = _instId Then Exit Property
            _instId = value
            OnPropertyChanged("instId")
        End Set
    End Property

    Property side As String
        Get
            Return _side
        End Get
        Set(value As String)
            If value = _side Then Exit Property
            _side = value
            OnPropertyChanged("side")
        End Set
    End Property

    Property price As Decimal
        Get
            Return _price
        End Get
        Set(value As Decimal)
            ' Decimal equality ignores trailing zeros, so setting 100.0 over 100 raises no event.
            If value = _price Then Exit Property
            _price = value
            OnPropertyChanged("price")
        End Set
    End Property

    Property vol As Integer
        Get
            Return _vol
        End Get
        Set(value As Integer)
            If value = _vol Then Exit Property
            _vol = value
            OnPropertyChanged("vol")
        End Set
    End Property

    Property orderType As String
        Get
            Return _orderType
        End Get
        Set(value As String)
            If value = _orderType Then Exit Property
            _orderType = value
            OnPropertyChanged("orderType")
        End Set
    End Property

    ''' <summary>
    ''' new, sent, live, partially_filled, canceling, canceled, filled, failed
    ''' </summary>
    Property status As String
        Get
            Return _status
        End Get
        Set(value As String)
            ' Status comparison is case-sensitive, so "Live" counts as a change from "live" and
            ' does not count as active in boolActive.
            If value = _status Then Exit Property
            _status = value
            OnPropertyChanged("status")
        End Set
    End Property

    Property avgFilled As Decimal
        Get
            Return _avgFilled
        End Get
        Set(value As Decimal)
            If value = _avgFilled Then Exit Property
            _avgFilled = value
            OnPropertyChanged("avgFilled")
        End Set
    End Property

    Property filled As Integer
        Get
            Return _filled
        End Get
        Set(value As Integer)
            If value = _filled Then Exit Property
            _filled = value
            OnPropertyChanged("filled")
        End Set
    End Property

    Property notes As String
        Get
            Return _notes
        End Get
        Set(value As String)
            If value = _notes Then Exit Property
            _notes = value
            OnPropertyChanged("notes")
        End Set
    End Property

    Property changeTime As String
        Get
            Return _changeTime
        End Get
        Set(value As String)
            If value = _changeTime Then Exit Property
            _changeTime = value
            OnPropertyChanged("changeTime")
        End Set
    End Property

    ''' <summary>
    ''' 仍在券商處作用中（CancelOrder 可刪）的委託
    ''' </summary>
    Friend ReadOnly Property boolActive As Boolean
        Get
            ' An order counts as active while it is new, sent, live, partially filled or
            ' canceling. It is inactive once filled, canceled or failed, and also while its status
            ' is still empty.
            Return {"new", "sent", "live", "partially_filled", "canceling"}.Contains(_status)
        End Get
    End Property

    ''' <summary>
    ''' The event is raised synchronously on whichever thread sets the property. When no handler is
    ''' attached, RaiseEvent does nothing.
    ''' </summary>
    Protected Sub OnPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
