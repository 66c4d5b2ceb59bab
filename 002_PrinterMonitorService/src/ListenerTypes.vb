''' <summary>
''' The kind of events a configured listener receives; each section reader tags its listeners
''' with one.
''' </summary>
Public Enum ListenerTypes
    PrinterEventListener
    PrintJobEventListener
End Enum
