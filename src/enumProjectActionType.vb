''' <summary>
''' Names three kinds of project action, with implicit values 0, 1 and 2.
''' </summary>
Friend Enum enumProjectActionType
    NewProject
    OpenProject
    OpenTemplate
End Enum
