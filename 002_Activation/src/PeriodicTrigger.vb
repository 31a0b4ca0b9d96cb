''' <summary>
''' 自动更新配置
''' </summary>
Public NotInheritable Class PeriodicTrigger

#Region "Singleton"
    ''' <summary>
    ''' Created on the first GetInstance call and reused after that.
    ''' </summary>
    Private Shared _instance As PeriodicTrigger = Nothing

    ''' <summary>
    ''' 单例
    ''' </summary>
    Public Shared Function GetInstance() As PeriodicTrigger
        If _instance Is Nothing Then
            _instance = New PeriodicTrigger
        End If

        Return _instance
    End Function

    Private Sub New()
    End Sub
#End Region 'Singleton

#Region "Reg"

    ''' <summary>
    ''' 检查更新后下次检查的时间点
    ''' </summary>
    Private _interval As Double = TimeSpan.FromMinutes(10).TotalMilliseconds

    ''' <summary>
    ''' 下次检查时间点
    ''' </summary>
    Public Function GetIntervalMinutes() As Double
        ' Converts the stored milliseconds back to minutes, so the default 600000 ms reads as 10.
        Return TimeSpan.FromMilliseconds(_interval).TotalMinutes
    End Function

    ''' <summary>
    ''' 下次检查时间点
    ''' </summary>
    Public Sub SetIntervalMinutes(value As Double)
        ' For example, 0.5 minutes becomes 30000 ms. A running timer takes the new interval at
        ' once, and a later SetEnabled(True) also uses it.
        _interval = TimeSpan.FromMinutes(value).TotalMilliseconds
        ' System.Timers.Timer rejects an Interval of zero or below, so the value must be positive
        ' while a timer exists.
        If Not _timer Is Nothing Then _timer.Interval = _interval
    End Sub

    ''' <summary>
    ''' 是否启用自动更新
    ''' </summary>
    Private _enableAutoUpdate As Boolean = False

    ''' <summary>
    ''' 是否启用自动更新
    ''' </summary>
    Public Function IsEnabled() As Boolean
        Return _enableAutoUpdate
    End Function

    ''' <summary>
    ''' 是否启用自动更新
    ''' </summary>
    Public Sub SetEnabled(nValue As Boolean)
        '有变更才设置
        If Not _enableAutoUpdate = nValue Then
            '是否开启检查更新
            If Not _timer Is Nothing Then
                ' Any change of state tears down the old timer, so turning off disposes it and
                ' turning on always builds a fresh one.
                _timer.Stop()
                _timer.Dispose()
            End If
            _timer = Nothing
            If nValue Then

                ' Building the timer only when enabling means a disabled trigger keeps no timer
                ' alive.
                _timer = New Timers.Timer

                _timer.Interval = _interval

                ' Elapsed fires on a thread-pool thread and repeats by default, so CheckUpdate
                ' handlers run off the UI thread at every interval.
                AddHandler _timer.Elapsed, Sub()
                                               DoCheckUpdate()
                                           End Sub

                _timer.Start()
            End If

            _enableAutoUpdate = nValue
        End If
    End Sub

#End Region 'Reg

#Region "Events"

    ''' <summary>
    ''' 检查更新事件
    ''' </summary>
    Private Event CheckUpdate As Callback

    ''' <summary>
    ''' 定时器，用于检查更新
    ''' </summary>
    Private _timer As Timers.Timer = Nothing


    ''' <summary>
    ''' 注册检查更新事件
    ''' </summary>
    Public Sub [AddHandler](handler As Callback)
        ' The event is private, so these bracketed methods are the only way for outside code to
        ' subscribe.
        AddHandler CheckUpdate, handler
    End Sub

    ''' <summary>
    ''' 反注册检查更新事件
    ''' </summary>
    Public Sub [RemoveHandler](handler As Callback)
        RemoveHandler CheckUpdate, handler
    End Sub

    ''' <summary>
    ''' 触发更新检查的回调
    ''' </summary>
    Private Sub DoCheckUpdate()
        ' CheckUpdateEvent is the hidden backing delegate; the check skips raising when there are
        ' no handlers, and handlers receive no arguments.
        If CheckUpdateEvent IsNot Nothing Then
            RaiseEvent CheckUpdate()
        End If
    End Sub

#End Region 'Events

End Class 'PeriodicTrigger
