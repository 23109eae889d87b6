' Stand-in for the interface library PWID: the enumerations the kernel uses.
Namespace Enumerations

    ''' <summary>Message box style; the values are those of MsgBoxStyle.</summary>
    <Flags>
    Public Enum PACTwareEnumMessageTypes
        PACTwareMessageOK = 0
        YesNo = 4
        Err = 16
        Question = 32
        Exclamation = 48
        EX_CODE_WARNING = 48
        DefaultButton2 = 256
    End Enum

    ''' <summary>Message box answer; the values are those of MsgBoxResult.</summary>
    Public Enum PACTwareEnumMessageReturn
        OK = 1
        Yes = 6
        No = 7
    End Enum

    Public Enum PACTwareEnumNodeOnlineState
        Offline
        OfflineMixedState
        Connected
        ConnectedFaulty
    End Enum

    Public Enum PACTwareEnumNodeChangeState
        Unchanged
        Changed
    End Enum

    Public Enum PACTwareEnumDeviceUseCase
        Project
        ExchangeDevice
    End Enum

End Namespace
