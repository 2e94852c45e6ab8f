''' <summary>
''' The state of a report request, kept as a number in the repository's request table (Status).
''' A new request is Queued (0). Invalid is no state: asking for it means every state.
''' </summary>
Public Enum eRequestStatus As Integer
    Invalid = -1
    Queued = 0
    Running = 1
    Running_out_of_process = 2
    Completed = 3
    Failed = 4
    Terminated = 5
End Enum
