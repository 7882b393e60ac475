''' <summary>
''' Process-wide settings of the library.
''' </summary>
Public Module ExpandModule

    ''' <summary>
    ''' Level of the library's trace output. Its level comes from the "ExpandTrace" switch in the
    ''' application's configuration file (system.diagnostics/switches) and is Error when that file
    ''' names none, so info lines (xInfo and the client's SelectData traces) are written only when
    ''' the level is raised to Info or Verbose. The level can also be set in code.
    ''' </summary>
    Public ReadOnly Property TraceSwitch As New System.Diagnostics.TraceSwitch("ExpandTrace", "Expand trace output", "Error")

End Module
