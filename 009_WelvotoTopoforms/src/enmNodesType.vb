''' <summary>
''' The two root nodes of the selector, in their order.
''' </summary>
Public Enum enmNodesType
    Consultation
    Edition
End Enum
