''' <summary>
''' The parity bit a word is sent with: NONE sends the word's own odd parity, BAD inverts it.
''' </summary>
Public Enum PARITY As Byte
    NONE = 0
    BAD = 1
End Enum
