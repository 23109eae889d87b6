' Holds assembly-wide fields typed to the PACTware interfaces and to clsPWBO and clsLanguage. None
' is assigned here, so each stays Nothing until other code sets it, and every user must run after
' that assignment.
Imports PWUtil5
Imports PWID
Imports PWID.Interfaces

Friend Module modGlobalVariables
    Public PWPOUiKernel As IPACTwareUIKernel
    Public PWPOGuiInvoke As IPACTwareGUIThreadInvoker
    Public PWBO As IPACTwareKernel
    Public PWBOError As IPACTwareErrorHandler
    Public PWBOInt As PWID.Intern.Interfaces.IPACTwareKernelInt
    Public PWBOAction As IPACTwareAction
    Public PWBOPriv As clsPWBO
    Public PWUA As PWID.Intern.Interfaces.IPACTwareUserAuthenticationInt
    Public PWDB As IPACTwareDatabase
    Public PWDBInt As PWID.Intern.Interfaces.IPACTwareDatabaseInt
    Public PACTwareSystemInformation As IPACTwareSystemInformation
    '
    ' --- Sprachunterstützung
    '
    Public MainLanguage As clsLanguage
End Module
