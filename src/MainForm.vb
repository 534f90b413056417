' Declares the state of the main form: string-keyed collections of strategies, orders and quotes,
' BindingList fields for data binding, connection and closing flags, per-key semaphores,
' completion sources for awaiting asynchronous outcomes, and the form's WithEvents controls.
Imports System.Collections.Concurrent
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' ConcurrentDictionary permits adds, lookups and removals from several threads without outside
    ''' locking, and Friend exposes this one to other code in the same assembly.
    ''' </summary>
    Friend dicStrategy As ConcurrentDictionary(Of String, Strategy)
    Private dicOrder As ConcurrentDictionary(Of String, Order)
    ''' <summary>
    ''' Unlike the concurrent dictionaries around it, a plain Dictionary has no internal
    ''' synchronization, so writes from several threads need outside coordination.
    ''' </summary>
    Private dicQuote As Dictionary(Of String, Quote)
    ''' <summary>
    ''' BindingList raises ListChanged when items are added or removed, which lets a bound grid
    ''' refresh without manual redraws.
    ''' </summary>
    Private bindingStrategy As BindingList(Of Strategy)
    Private bindingOrder As BindingList(Of Order)
    Private bindingQuote As BindingList(Of Quote)
    Private strStatus() As String
    Private strStockFut As List(Of String)
    Private strEtfFut As List(Of String)
    Private strStockOpt As List(Of String)
    Private strEtfOpt As List(Of String)
    Private strIndexFut As List(Of String)
    Private strIndexOpt As List(Of String)
    Private boolConnectingBroker As Boolean
    Private boolConnectingQuoter As Boolean
    Private boolClosing As Boolean
    Friend boolStopBackTest As Boolean
    Private boolTrading As Boolean
    ''' <summary>
    ''' Byte holds 0 to 255, and Visual Basic checks integer overflow by default, so stepping past
    ''' 255 throws OverflowException.
    ''' </summary>
    Private bytSecond As Byte
    Private dicSession As Dictionary(Of String, String)
    Private strTMF As String
    Private strTXF As String
    Private strMXF As String
    Private strIndices() As String
    Private tmfBid As Integer
    Private tmfAsk As Integer
    Private fomPriceOrder As PriceId
    Private fomTick As FormTick
    Private orderTimes As Integer
    Private dicTradeMonitor As Dictionary(Of String, TradeMonitor)

    ''' <summary>
    ''' A ReadOnly field can be assigned only in its declaration or a constructor.
    ''' </summary>
    Private ReadOnly args() As String
    Private dicClearInv As Dictionary(Of String, Date)
    Private _bannerShown As Boolean
    Private datLastCheckInventory As Date
    ''' <summary>
    ''' Each string key gets its own SemaphoreSlim, so waiting on one key does not block the others.
    ''' </summary>
    Private dicInstIdSemaphores As Dictionary(Of String, Threading.SemaphoreSlim)
    ''' <summary>
    ''' A TaskCompletionSource hands out a Task that finishes, with a Boolean, when SetResult is
    ''' called, letting an awaiting caller resume at that point.
    ''' </summary>
    Private dicOrderCompletion As Dictionary(Of String, TaskCompletionSource(Of Boolean))
    Private intSeq As Integer
    Private dicCancelCompletion As ConcurrentDictionary(Of String, TaskCompletionSource(Of Boolean))
    Private dicCommRatio As Dictionary(Of String, Integer)
    Private intConnectQuoterTimes As Integer
    Private intConnectBrokerTimes As Integer
    Private datLast As Date

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets Handles clauses attach handlers, and assigning a new control to the field
    ''' moves those handlers to it.
    ''' </summary>
    Friend WithEvents btnNextOne As Button
    Friend WithEvents btnStopBackTest As Button
    Friend WithEvents tbxModifyStrategy As TextBox
    Friend WithEvents btnModifyStrategy As Button
    Friend WithEvents tbxTMF As TextBox
    Friend WithEvents btnQuoteTMF As Button
    Friend WithEvents tbxCDF As TextBox
    Friend WithEvents btnQuoteCDF As Button
    Friend WithEvents nudCDF As NumericUpDown
    Friend WithEvents nudTMF As NumericUpDown
    Friend WithEvents tbxComm As TextBox
    Friend WithEvents btnClearCancel As Button
    Friend WithEvents cbResetFirstRef As CheckBox
    Friend WithEvents cbFollow As CheckBox
    Friend WithEvents btnRemoveStrategy As Button
    Friend WithEvents Label6 As Label
    Friend WithEvents Label7 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Label9 As Label
    Friend WithEvents cbxTestMode As CheckBox
    Friend WithEvents Label12 As Label
    Friend WithEvents Label13 As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents pnlControl As Panel
    Friend WithEvents pnlIDPW As Panel
    Friend WithEvents cbAutoClose As CheckBox
    Friend WithEvents btnAlert As Button
    Friend WithEvents btnChangeInv As Button
    Friend WithEvents nudInv As NumericUpDown
    Friend WithEvents btnAggregate As Button

    Private ReadOnly strAlert As String
End Class
