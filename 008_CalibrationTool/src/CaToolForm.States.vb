Partial Public Class CaToolForm

    ''' <summary>
    ''' States of the connection state machine that TimerTick_Tick drives. Names that begin with an
    ''' underscore are passing states that hand over to another one. Startup is 0, and no periodic
    ''' request is started while the state is 0.
    ''' </summary>
    Public Enum MyState
        Startup = 0
        _Loading
        NotConnected
        _ConnectionRequest
        _ActivateProtocolWRJE
        _StartConnection
        TryingConnecting
        _ConnectionEstablished
        Connected
        Calibrating
        _CalibratingEnd
        Equalizing
        _EqualizingEnd
        _ConnectionInterrupted
        ConnectionTryngRestoring
        _ConnectionRestored
        _ConnectionTerminated
        ConnectionCloseRequest
    End Enum

    ''' <summary>
    ''' Steps of a calibration, set through CalSetState.
    ''' </summary>
    Public Enum CalState
        Init
        Started
        ZeroToDo
        ZeroDone
        Channels
        Aborted
        Failed
        Completed
    End Enum

    ''' <summary>
    ''' Steps of an equalization, set through EquSetState.
    ''' </summary>
    Public Enum EquState
        Init
        Started
        ZeroDone
        Channels
        Aborted
        Failed
        Completed
    End Enum

    ''' <summary>
    ''' The unit of the live display, in the order of the items of cbx_DisplayUnit.
    ''' </summary>
    Public Enum DisplayUnits
        AdcPoints = 0
        mV = 1
        Weight = 2
    End Enum

End Class
