''' <summary>
''' Holds shared string and number constants: braced class-ID GUID strings for components and
''' references, two catalogue file names, the CUI_PROGRESS string and the default language ID 1031.
''' Const values are substituted at compile time wherever they are used, so changing one takes
''' effect only after rebuilding the code that uses it.
''' </summary>
Friend Module modGlobalConsts

#Region " Komponenten-Konstanten "
    Public Const CCLASSID_PWBO As String = "{48A2E6A0-2924-4231-A03F-1B170560BD1C}"
    Public Const CCLASSID_PWCAT As String = "{3BB26ABA-F49F-4264-B610-39E402402986}"
    Public Const CCLASSID_DEBUG As String = "{2AC3D974-B4C8-4206-BAF8-631B553864C8}"
#End Region

#Region " Referenz Konstanten "
    Public Const CCLASSID_DOCOL As String = "{F670AFB6-B6C9-4beb-8CAE-C5064DE6F3A0}"
    Public Const CCLASSID_BASE_CONTROL As String = "{BF398492-916A-4a4e-9451-8533FA910E40}"
#End Region

#Region "Catalogue Konstanten"
    Public Const CPACTWARE_CATALOGUE_FILE As String = "PACTWARE.CAT"
    Public Const CPACTWARE_CATALOGUESCAN_ACTIVE_FILE As String = "PACTWARECATALOGUESCANACTIVE.TXT"
#End Region

    Public Const CUI_PROGRESS As String = "######PROGRESSDIALOG#######"

#Region " Sprach Konstanten "
    Public Const CDEFLANGUAGEID As Integer = 1031
#End Region
End Module
