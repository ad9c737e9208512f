''' <summary>
''' Represents the recording/playback state of a transmit slot.
''' </summary>
Public Enum SlotState
    ''' <summary>
    ''' First member, so it is the default value.
    ''' </summary>
    Idle
    Recording
    TxPlaying
    PcPlaying
End Enum
