' Hands out one shared, lazily created Word2016Registry object per setting name, tied to the
' registry key path the AbstractRegistry base uses for it. Every property passes its reflected
' accessor name to GetRegistryValue, which normalizes it with ToPropertyName and caches one
' instance per name in the values dictionary. Most settings fall back to the 16.0 Word options
' key, and the rest pass a specific key constant. The settings and key choices mirror
' Word2013Registry except for the Office version segment, and this class keeps its own cache.
Imports Microsoft.Office.Interop.Word

Imports System.Reflection
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' T only reaches AbstractRegistry(Of T); each closed type has a separate shared dictionary, and
''' none of them is shared with Word2013Registry.
''' </summary>
Public Class Word2016Registry(Of T)
    Inherits AbstractRegistry(Of T)
#Region "values"
    ''' <summary>
    ''' Default key for the one-argument overload; only the 16.0 segment differs from the 15.0
    ''' class.
    ''' </summary>
    Private Const WordKey As String = "Software\Microsoft\Office\16.0\Word\Options"
    Private Const DataKey As String = "Software\Microsoft\Office\16.0\Word\Data"
    Private Const ProofingTools As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Office"
    Private Const Toolbars As String = "Software\Microsoft\Office\16.0\Common\Toolbars\Word"
    Private Const SecurityKey As String = "Software\Microsoft\Office\16.0\Word\Security"
    Private Const FixedFormatKey As String = "Software\Microsoft\Office\16.0\Common\FixedFormat"
    ''' <summary>
    ''' This key and ProofingTools carry no version, so they are identical in both registry classes.
    ''' </summary>
    Private Const IEKey As String = "Software\Microsoft\Internet Explorer"

    ''' <summary>
    ''' Keyed by converted name only, so whichever call first adds a name fixes that entry's key
    ''' path.
    ''' </summary>
    Private Shared values As New Dictionary(Of String, Word2016Registry(Of T))()
#End Region
#Region "public readonly"
    ''' <summary>
    ''' Private, so GetRegistryValue is the only way to get an instance, giving at most one per name
    ''' for a given T.
    ''' </summary>
    Private Sub New(ByVal key As String, ByVal name As String)
        MyBase.New(key, name)
    End Sub
    ''' <summary>
    ''' Supplies WordKey, which is the same as passing WordKey explicitly as the later properties
    ''' do.
    ''' </summary>
    Private Shared Function GetRegistryValue(ByVal name As String) As Word2016Registry(Of T)
        Return GetRegistryValue(Word2016Registry(Of T).WordKey, name)
    End Function
    Private Shared Function GetRegistryValue(ByVal key As String, ByVal name As String) As Word2016Registry(Of T)
        ' A getter's reflected name is "get_" followed by the property name, so the converted form
        ' is what the dictionary and constructor receive.
        name = Word2016Registry(Of T).ToPropertyName(name)
        ' An existing entry wins and the key argument is then unused, so requesting a known name
        ' with a different key still yields the original key.
        If Not Word2016Registry(Of T).values.ContainsKey(name) Then
            Word2016Registry(Of T).values.Add(name, New Word2016Registry(Of T)(key, name))
        End If
        Return Word2016Registry(Of T).values(name)
    End Function
    Public Shared ReadOnly Property LivePreview() As Word2016Registry(Of T)
        Get
            ' Example: the first read of Word2016Registry(Of Integer).LivePreview gets
            ' "get_LivePreview", stores a new instance built with the 16.0 WordKey and returns it;
            ' the second read skips creation and returns the same object.
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AutosaveInterval() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AutoWordSelect() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property WordSpellingOptions() As Word2016Registry(Of T)
        Get
            ' Uses the version-free proofing path instead of the Word options key.
            Return Word2016Registry(Of T).GetRegistryValue(ProofingTools, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowTabs() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowSpaces() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowParaMarks() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowHiddenText() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowCondHyphens() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowAnchors() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowOptBreaks() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowAllFormatting() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property DisableBootToOfficeStart() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ExpandHeadings() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property Ruler() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AllowSelectionFloaties() As Word2016Registry(Of T)
        Get
            ' Points at the 16.0 common toolbars branch for Word.
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).Toolbars, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property Settings() As Word2016Registry(Of T)
        Get
            ' The only setting under DataKey.
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).DataKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property VBAWarnings() As Word2016Registry(Of T)
        Get
            ' Shares SecurityKey with AccessVBOM; distinct names keep the two cached separately.
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).SecurityKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AccessVBOM() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).SecurityKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ViewFixedFormat() As Word2016Registry(Of T)
        Get
            ' FixedFormatKey lies under the Common branch, outside Word's own subtree.
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).FixedFormatKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property TypedURLs() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).IEKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomBottomMargin() As Word2016Registry(Of T)
        Get
            ' Passing WordKey here and below is equivalent to the one-argument overload.
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomTopMargin() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomLeftMargin() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomRightMargin() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property DeveloperTools() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property KeepUnsavedChanges() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property RevModeBalloons() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    ''' <summary>
    ''' A new setting needs a unique property name, since that name alone picks the cached instance
    ''' and its key.
    ''' </summary>
    Public Shared ReadOnly Property RevModeShowSimpleMarkup() As Word2016Registry(Of T)
        Get
            Return Word2016Registry(Of T).GetRegistryValue(Word2016Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
#End Region
End Class
