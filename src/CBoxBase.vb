Imports System.ComponentModel
Imports Bricscad.ApplicationServices

Namespace BASE

    ''' <summary>
    ''' Base of every script module of the plug-in: what the window shows of it, how it is set up and
    ''' run on the drawing, and the licence check. The settings of a module are its own properties.
    ''' </summary>
    <Serializable()> Public MustInherit Class CBoxBase

        Private Shared pLanguageCodeShort As String = ""

        ''' <summary>
        ''' Two-letter code of the language of all texts, by default the one of the current UI culture.
        ''' Any code starting with "DE" gives German, every other English.
        ''' </summary>
        Public Shared Property LanguageCodeShort As String
            Get
                If String.IsNullOrEmpty(pLanguageCodeShort) Then Return Globalization.CultureInfo.CurrentUICulture.TwoLetterISOLanguageName
                Return pLanguageCodeShort
            End Get
            Set(value As String)
                pLanguageCodeShort = value
            End Set
        End Property

        ''' <summary>The language as index of the texts in CBoxConstants: 0 English, 1 German.</summary>
        Public Shared ReadOnly Property LanguageCodeAsInt As Integer
            Get
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return 1
                Return 0
            End Get
        End Property

        'Property displayed when selected in treeview
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemName As String
        'Tooltip of the treeview entry
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemDescription As String
        'Node of the treeview holding the module
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemGroupName As String
        'Execute per right-click allowed
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemEnabled As Boolean
        'Property displayed on selection & execute per right-click
        <Browsable(False)> Public MustOverride ReadOnly Property AcScriptItemName_DISPLAY As String
        Public MustOverride Function AcScriptItemDescriptionsLong() As String
        <Browsable(False)> Public MustOverride ReadOnly Property ModuleLimitedToCompanies As String
        <Browsable(False)> Public MustOverride ReadOnly Property DateFunctionIntroduction As String
        <Browsable(False)> Public MustOverride ReadOnly Property DateFunctionLastUpdate As String

        ''' <summary>Application (and its id) the licence of the module is asked for.</summary>
        <Browsable(False)> Public Overridable ReadOnly Property TORTERIORegAppName As String = "CBox"
        <Browsable(False)> Public Overridable ReadOnly Property TORTERIORegAppID As String = "0"

        ''' <summary>Called once when the plug-in is started, with the plug-in's folder.</summary>
        Public MustOverride Function initAssembly(ByVal Path As String) As Boolean
        ''' <summary>Runs the module on the drawing.</summary>
        Public MustOverride Function executeFunction(ByVal AcadDoc As Document) As Boolean

        ''' <summary>The licence check: asks the maker's licence service whether the module's application is activated.</summary>
        Public Overridable Function IsActivated(ByVal Product As Reflection.Assembly) As Boolean
            Return TORTERIOLicence.IsActivated(TORTERIORegAppName, TORTERIORegAppID, Product)
        End Function

    End Class

End Namespace
