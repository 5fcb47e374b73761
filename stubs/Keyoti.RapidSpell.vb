' Stand-in for the host library Keyoti.RapidSpell: the members the web client calls.
Imports CylaTia.HostStandIn

Namespace Keyoti.RapidSpell
    Public Enum LanguageType
        Dutch = 0
        English_UK = 1
        French = 2
        German = 3
        Italian = 4
        Portuguese = 5
        Spanish = 6
    End Enum

    ''' <summary>
    ''' The spell checker's launcher, a plain control: it renders the button that starts checking
    ''' and keeps the settings the page gives it; the checking itself is the spell checker's.
    ''' </summary>
    Public Class RapidSpellWebLauncher
        Inherits System.Web.UI.WebControls.WebControl

        Public ReadOnly Button As New System.Web.UI.HtmlControls.HtmlInputButton
        Public ClientFilesFolder As String
        Public DictFile As String
        Public GuiLanguage As LanguageType
        Public IgnoreXML As Boolean
        Public LanguageParser As LanguageType
        Public LicenseKey As String
        Public TextComponentInterface As TextComponentInterfaceType
        Public WarnDuplicates As Boolean

        Public ReadOnly Property ClientSideObject As String
            Get
                Return ClientID & "_SpellChecker"
            End Get
        End Property

        Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
            Button.ID = ClientID & "_Button"
            Button.Attributes("title") = ToolTip
            Button.RenderControl(writer)
        End Sub
    End Class

    Public Enum TextComponentInterfaceType
        TextBoxClientSide = 0
    End Enum

End Namespace
