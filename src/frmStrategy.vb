' Strategy holds one instrument's strategy settings and live values, and raises PropertyChanged so
' bound views refresh; every setter returns early when the value is unchanged, so no event fires
' for a repeated assignment. InValue and priceInIndex are computed on each read, so the setters of
' their inputs also announce those names. A per-side pair of cancellation sources is swapped under
' a lock, so each side keeps at most one live token. ToastForm is a small top-most tool window
' that Message places at the bottom-right of the primary screen.
Imports System.ComponentModel
Imports System.Threading

Public Class Strategy
    Implements INotifyPropertyChanged
    Private _price As Decimal
    Private _priceInIndex As Decimal
    Private _priceTMF As Integer
    Private _down As Decimal
    ''' <summary>
    ''' Until set, the upper bound is the largest Decimal and the lower bound is zero, the widest
    ''' range the type allows.
    ''' </summary>
    Private _stopUp As Decimal = Decimal.MaxValue
    Private _stopDown As Decimal = 0
    Private _active As Boolean = False
    Private _up As Decimal = 1000000

    Private _balance As Integer
    Private _bal_ExI As Integer
    Private _cash As Integer
    Friend lstBuyOrders As New List(Of OrderEntry)
    Friend lstSellOrders As New List(Of OrderEntry)
    Friend pauseAdvanceBuy As DateTime = DateTime.MaxValue    ' 暫停提前買
    Friend pauseAdvanceSell As DateTime = DateTime.MaxValue   ' 暫停提前賣
    Friend isBuying As Boolean
    Friend isSelling As Boolean
    ''' <summary>
    ''' Slot 0 is the buy side and slot 1 the sell side, as chosen in ReplaceNewQuoteCts; a slot is
    ''' Nothing before its first replace and after CancelAndDisposeQuoteCts.
    ''' </summary>
    Private newQuoteCts(1) As CancellationTokenSource     ' ← 買、賣各佔一格
    ''' <summary>
    ''' Guards only the reads and writes of the two slots; cancelling and disposing happen after the
    ''' lock is released.
    ''' </summary>
    Private ReadOnly ctsLock As New Object()                    ' 保護上面這格

    ''' <summary>
    ''' One source is live per side. Calling this cancels every token handed out earlier for that side,
    ''' and only the returned token stays valid.
    ''' </summary>
    Public Function ReplaceNewQuoteCts(isBuy As Boolean) As CancellationToken
        Dim old As CancellationTokenSource = Nothing
        Dim i = If(isBuy, 0, 1)
        ' The new source is built before taking the lock, which keeps the locked section down to
        ' the swap itself.
        Dim fresh = New CancellationTokenSource()

        ' Taking the old source and storing the new one in one locked step means that, with two
        ' concurrent callers, the later one retires the earlier one's source, so only one source
        ' per side stays stored.
        SyncLock ctsLock
            If newQuoteCts(i) IsNot Nothing Then old = newQuoteCts(i)
            newQuoteCts(i) = fresh           ' 立即換新
        End SyncLock

        ' Cancel runs callbacks registered on the old token synchronously, so it is done outside
        ' the lock to keep those callbacks from running while ctsLock is held.
        If old IsNot Nothing Then
            Try
                ' An ObjectDisposedException here is ignored, and Dispose is still called; a
                ' second Dispose on a CancellationTokenSource has no effect.
                old.Cancel()              ' 安全取消舊 CTS
            Catch ex As ObjectDisposedException
            End Try
            old.Dispose()                 ' 釋放舊 CTS
        End If

        Return fresh.Token                ' 回傳新 Token
    End Function

    ''' <summary>
    ''' Leaves both sides Nothing. A second call does nothing, and a later ReplaceNewQuoteCts starts
    ''' a fresh source.
    ''' </summary>
    Public Sub CancelAndDisposeQuoteCts()
        ' Uses the same take-then-clear pattern per slot as ReplaceNewQuoteCts, so a disposed
        ' source is never left stored in the array.
        For i = 0 To 1
            Dim old As CancellationTokenSource = Nothing
            SyncLock ctsLock                                ' ← 鎖在最上面
                old = newQuoteCts(i)
                newQuoteCts(i) = Nothing
            End SyncLock

            If old IsNot Nothing Then
                Try
                    old.Cancel()           ' 立刻取消
                Catch ex As ObjectDisposedException      ' 已被處理過就忽略
                End Try
                old.Dispose()                          ' 釋放資源
            End If
        Next
    End Sub

    ''' <summary>
    ''' Write-only input that is used only by priceInIndex, so a change announces "priceInIndex"
    ''' rather than its own name.
    ''' </summary>
    Friend WriteOnly Property priceTMF As Integer
        Set(value As Integer)
            If value = _priceTMF Then Exit Property
            _priceTMF = value
            OnPropertyChanged("priceInIndex")
        End Set
    End Property

    Property active() As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            If value = _active Then Exit Property
            _active = value
            OnPropertyChanged("active")
        End Set
    End Property

    Public Property instId As String = ""   ' 方案 代碼
    Property [ref] As Decimal
        Get
            Return _ref
        End Get
        Set(value As Decimal)
            If value = _ref Then Exit Property
            _ref = value
            OnPropertyChanged("ref")
        End Set
    End Property

    Property stepR As Double
        Get
            Return _stepR
        End Get
        Set(value As Double)
            If value = _stepR Then Exit Property
            _stepR = value
            OnPropertyChanged("stepR")
        End Set
    End Property

    Property minGap As Double
        Get
            Return _minGap
        End Get
        Set(value As Double)
            If value = _minGap Then Exit Property
            _minGap = value
            OnPropertyChanged("minGap")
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

    Property orderN As Integer
        Get
            Return _orderN
        End Get
        Set(value As Integer)
            If value = _orderN Then Exit Property
            _orderN = value
            OnPropertyChanged("orderN")
        End Set
    End Property

    Property balance As Integer
        Get
            Return _balance
        End Get
        Set(value As Integer)
            If value = _balance Then Exit Property
            _balance = value
            OnPropertyChanged("balance")
            ' InValue is derived from balance, so bindings to it must also be told to refresh.
            OnPropertyChanged("InValue")
        End Set
    End Property

    ''' <summary>
    ''' Multiplies three Decimal values and converts the result to Integer, which rounds to the
    ''' nearest even number and throws OverflowException outside the Integer range; e.g. price 50.5,
    ''' balance 2000, ratio 1 gives 101000.
    ''' </summary>
    ReadOnly Property InValue As Integer
        Get
            Return price * balance * ratio
        End Get
    End Property


    Property InValueUp As Integer
        Get
            Return _InValueUp
        End Get
        Set(value As Integer)
            If value = _InValueUp Then Exit Property
            _InValueUp = value
            OnPropertyChanged("InValueUp")
        End Set
    End Property

    Property afterUp As String
        Get
            Return _afterUp
        End Get
        Set(value As String)
            If value = _afterUp Then Exit Property
            _afterUp = value
            OnPropertyChanged("afterUp")
        End Set
    End Property

    Property InValueDown As Integer
        Get
            Return _InValueDown
        End Get
        Set(value As Integer)
            If value = _InValueDown Then Exit Property
            _InValueDown = value
            OnPropertyChanged("InValueDown")
        End Set
    End Property

    Property afterDown As String
        Get
            Return _afterDown
        End Get
        Set(value As String)
            If value = _afterDown Then Exit Property
            _afterDown = value
            OnPropertyChanged("afterDown")
        End Set
    End Property
    Private _ref As Decimal
    Private _stepR As Double = Double.MaxValue
    Private _minGap As Double = Double.MaxValue
    Private _vol As Integer = 0
    Private _orderN As Integer = 0
    ''' <summary>
    ''' InValueUp starts at Integer.MaxValue and InValueDown at Integer.MinValue, and both
    ''' after-texts start as "暫停".
    ''' </summary>
    Private _InValueUp As Integer = Integer.MaxValue
    Private _afterUp As String = "暫停"
    Private _InValueDown As Integer = Integer.MinValue
    Private _afterDown As String = "暫停"
    Property price As Decimal
        Get
            Return _price
        End Get
        Set(value As Decimal)
            If value = _price Then Exit Property
            _price = value

            OnPropertyChanged("price")
            OnPropertyChanged("InValue")
            ' price feeds both InValue and priceInIndex, so three names are raised for one change.
            OnPropertyChanged("priceInIndex")
        End Set
    End Property

    ReadOnly Property priceInIndex As Decimal
        Get
            ' Math.Max keeps the divisor at least 1 when priceTMF is still 0 or negative, so there
            ' is no division by zero; e.g. price 100, ratio 2, priceTMF 20 gives 100 × 2 / 10 / 20
            ' = 1.
            Return _price * ratio / 10 / Math.Max(_priceTMF, 1)
        End Get
    End Property

    Property stopUp As Decimal
        Get
            Return _stopUp
        End Get
        Set(value As Decimal)
            If value = _stopUp Then Exit Property
            _stopUp = value
            OnPropertyChanged("stopUp")
        End Set
    End Property

    Property stopDown As Decimal
        Get
            Return _stopDown
        End Get
        Set(value As Decimal)
            If value = _stopDown Then Exit Property
            _stopDown = value
            OnPropertyChanged("stopDown")
        End Set
    End Property
    Property up As Decimal
        Get
            Return _up
        End Get
        Set(value As Decimal)
            If value = _up Then Exit Property
            _up = value
            OnPropertyChanged("up")
        End Set
    End Property
    Property down As Decimal
        Get
            Return _down
        End Get
        Set(value As Decimal)
            If value = _down Then Exit Property
            _down = value
            OnPropertyChanged("down")
        End Set
    End Property

    ''' <summary>
    ''' ratio has no change notification, so views showing InValue or priceInIndex refresh only when
    ''' price, balance or priceTMF next changes.
    ''' </summary>
    Property ratio As Decimal
    Property endDay As String = ""

    ''' <summary>
    ''' 觸及自設上限而停止時，以 ToastForm 告知使用者；交給主視窗顯示後即返回，不阻塞下單流程。
    ''' </summary>
    Sub Message()
        ' Takes the first open MainForm; with none open there is no window to marshal to, and the
        ' call does nothing.
        Dim mf = Application.OpenForms.OfType(Of MainForm).FirstOrDefault()
        If mf Is Nothing Then Return
        ' BeginInvoke queues the toast on MainForm's UI thread and returns at once, so this can be
        ' called from a non-UI thread; the text is built inside the lambda, so priceInIndex and
        ' stopUp are read when it runs on the UI thread.
        mf.BeginInvoke(Sub() Call New ToastForm("策略停止", $"{instId} 換算指數{priceInIndex}高於自設上限{stopUp}，策略已停止").Show())
    End Sub
    Protected Sub OnPropertyChanged(propertyName As String)
        ' Handlers run synchronously on whichever thread called the setter.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class

Public Class ToastForm
    Inherits Form
    Private ReadOnly _lbl As Label                             ' 內部只放一個 Label

    Public Sub New(title As String, text As String)
        FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow    ' 工具視窗邊框
        ControlBox = True                                 ' 顯示關閉鈕
        MinimizeBox = False
        MaximizeBox = False
        ShowIcon = False
        ShowInTaskbar = False
        TopMost = True                                     ' 永遠置頂
        ' Manual start position lets OnShown set the location once the final size is known.
        StartPosition = FormStartPosition.Manual           ' 位置手動設定
        Opacity = 0.95                                     ' 微透明
        Padding = New Padding(12)                          ' 內邊距

        Me.Text = title                                           ' 視窗標題（若要看得到）
        _lbl = New Label With {                          ' 唯一的 Label
            .AutoSize = True,
            .MaximumSize = New Size(480, 0),       ' 寬度上限，高度自動
            .Text = text
        }
        Controls.Add(_lbl)
        ' With the label capped at 480 pixels wide and unlimited in height, long text wraps, and
        ' GrowAndShrink fits the form to the label.
        AutoSize = True                                    ' 讓 Form 依 Label 自動調整
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' start location
        Dim wa = Screen.PrimaryScreen.WorkingArea         ' 不含工作列
        Location = New Point(wa.Right - Me.Width - 20,     ' 右下角留 20px
                             wa.Bottom - Me.Height - 20)
    End Sub
End Class
