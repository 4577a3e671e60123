Namespace Traffic

    ''' <summary>
    ''' The level of the bus for one period: idle (centre), high or low. The names start with
    ''' different letters, which is how a word's period edits name them.
    ''' </summary>
    Public Enum SIGNAL_STATE As Byte
        IDLE = 0
        HIGH = 1
        LOW = 2
    End Enum

    ''' <summary>
    ''' What a marker stands for. Times, words and gaps are added by the generator; a message
    ''' (6) is classified by its command words when it ends (7 to 9).
    ''' </summary>
    Public Enum MARKER_TYPE As Byte
        TIME = 1
        RX_COMMAND_WORD = 2
        TX_COMMAND_WORD = 3
        DATA_WORD = 4
        STATUS_WORD = 5
        MESSAGE = 6
        MESSAGE_BC2RT = 7
        MESSAGE_RT2BC = 8
        MESSAGE_RT2RT = 9
        GAP = 10
    End Enum

    ''' <summary>
    ''' Where a time marker's text is drawn.
    ''' </summary>
    Public Enum MARKER_SUBTYPE As Byte
        MIDDLE = 0
        TOP = 1
        BOTTOM = 2
    End Enum

End Namespace
