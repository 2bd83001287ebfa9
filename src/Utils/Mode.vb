Namespace Utils
''' <summary>
''' How much of the program the workspace opens up. The values are ordered: each mode has what
''' the ones before it have, so callers compare with >=.
''' </summary>
Public Enum Mode
    Standard
    Managing
    Development
End Enum
End Namespace
