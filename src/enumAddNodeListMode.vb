''' <summary>
''' Combinable flags; Node, being zero, marks neither Children nor Parents.
''' </summary>
<Flags>
Public Enum enumAddNodeListMode
    Node = 0
    Children = 1
    Parents = 2
End Enum
