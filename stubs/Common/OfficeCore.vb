' Stand-in for Microsoft.Office.Core (Office's shared type library): only the enums and the
' command bar button that the module and the other stand-ins use.
Namespace Microsoft.Office.Core
    Public Enum MsoAutomationSecurity
        msoAutomationSecurityLow = 1
        msoAutomationSecurityByUI = 2
        msoAutomationSecurityForceDisable = 3
    End Enum

    Public Enum MsoLineStyle
        msoLineSingle = 1
        msoLineThinThin = 2
        msoLineThinThick = 3
        msoLineThickThin = 4
        msoLineThickBetweenThin = 5
    End Enum

    Public Enum MsoAppLanguageID
        msoLanguageIDInstall = 1
        msoLanguageIDUI = 2
        msoLanguageIDHelp = 3
        msoLanguageIDExeMode = 4
        msoLanguageIDUIPrevious = 5
    End Enum

    ''' <summary>A toolbar button as the host shows it.</summary>
    Public Class CommandBarButton
        Public Property Id As Integer
        Public Property FaceId As Integer
        Public Property Caption As String
        Public Property TooltipText As String
        Public Property Enabled As Boolean = True
        Public Property BeginGroup As Boolean
    End Class
End Namespace
