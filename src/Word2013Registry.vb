' Hands out one shared, lazily created Word2013Registry object per setting name, each bound to the
' registry key path that the AbstractRegistry base uses for that setting. Every public property
' passes its own reflected accessor name to GetRegistryValue. GetRegistryValue normalizes the name
' through the base class's ToPropertyName and looks it up in the shared values dictionary. The
' first request for a name makes the private constructor build an instance with the chosen key,
' and later requests return that same instance. Most settings fall back to the Word options key,
' and a few pass another key constant.
Imports Microsoft.Office.Interop.Word

Imports System.Reflection
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' T is only handed on to AbstractRegistry(Of T), but each closed type such as Word2013Registry(Of
''' Integer) gets its own shared values dictionary and its own instances.
''' </summary>
Public Class Word2013Registry(Of T)
    Inherits AbstractRegistry(Of T)
#Region "values"
    ''' <summary>
    ''' Default key for the one-argument GetRegistryValue overload; the 15.0 segment is what
    ''' separates these paths from Word2016Registry's 16.0 ones.
    ''' </summary>
    Private Const WordKey As String = "Software\Microsoft\Office\15.0\Word\Options"
    Private Const DataKey As String = "Software\Microsoft\Office\15.0\Word\Data"
    ''' <summary>
    ''' This path and IEKey carry no Office version, so Word2016Registry uses the same strings for
    ''' them.
    ''' </summary>
    Private Const ProofingTools As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Office"
    Private Const Toolbars As String = "Software\Microsoft\Office\15.0\Common\Toolbars\Word"
    Private Const SecurityKey As String = "Software\Microsoft\Office\15.0\Word\Security"
    Private Const FixedFormatKey As String = "Software\Microsoft\Office\15.0\Common\FixedFormat"
    Private Const IEKey As String = "Software\Microsoft\Internet Explorer"

    ''' <summary>
    ''' Cache keyed by the converted name alone; the key path plays no part in lookup.
    ''' </summary>
    Private Shared values As New Dictionary(Of String, Word2013Registry(Of T))()
#End Region
#Region "public readonly"
    ''' <summary>
    ''' Private, so instances come only from GetRegistryValue and at most one exists per name for a
    ''' given T.
    ''' </summary>
    Private Sub New(ByVal key As String, ByVal name As String)
        MyBase.New(key, name)
    End Sub
    ''' <summary>
    ''' Fills in WordKey; this matches passing WordKey explicitly, as the margin properties do.
    ''' </summary>
    Private Shared Function GetRegistryValue(ByVal name As String) As Word2013Registry(Of T)
        Return GetRegistryValue(Word2013Registry(Of T).WordKey, name)
    End Function
    Private Shared Function GetRegistryValue(ByVal key As String, ByVal name As String) As Word2013Registry(Of T)
        ' Inside a property getter the reflected name is "get_" plus the property name, so the
        ' ToPropertyName result, not that raw string, becomes both the dictionary key and the
        ' constructor argument.
        name = Word2013Registry(Of T).ToPropertyName(name)
        ' Only a missing name creates an instance; for a name already present the key argument is
        ' ignored, so the first caller's key sticks.
        If Not Word2013Registry(Of T).values.ContainsKey(name) Then
            Word2013Registry(Of T).values.Add(name, New Word2013Registry(Of T)(key, name))
        End If
        Return Word2013Registry(Of T).values(name)
    End Function
    Public Shared ReadOnly Property LivePreview() As Word2013Registry(Of T)
        Get
            ' Example: the first read of LivePreview receives "get_LivePreview", converts it,
            ' finds no entry, stores an instance built with WordKey and returns it; later reads
            ' for the same T return that stored object.
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AutosaveInterval() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AutoWordSelect() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property WordSpellingOptions() As Word2013Registry(Of T)
        Get
            ' The unprefixed ProofingTools is the same constant, a shared proofing path outside
            ' the Word options key.
            Return Word2013Registry(Of T).GetRegistryValue(ProofingTools, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowTabs() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowSpaces() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowParaMarks() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowHiddenText() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowCondHyphens() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowAnchors() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowOptBreaks() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ShowAllFormatting() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property DisableBootToOfficeStart() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ExpandHeadings() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property Ruler() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AllowSelectionFloaties() As Word2013Registry(Of T)
        Get
            ' Reads from the common toolbars path for Word rather than the Word options key.
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).Toolbars, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property Settings() As Word2013Registry(Of T)
        Get
            ' The only property that uses DataKey.
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).DataKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property VBAWarnings() As Word2013Registry(Of T)
        Get
            ' VBAWarnings and AccessVBOM share SecurityKey, and their distinct names keep them as
            ' separate dictionary entries.
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).SecurityKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property AccessVBOM() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).SecurityKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property ViewFixedFormat() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).FixedFormatKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property TypedURLs() As Word2013Registry(Of T)
        Get
            ' Uses the version-free IEKey, so both registry classes point this setting at the same
            ' path.
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).IEKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomBottomMargin() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomTopMargin() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomLeftMargin() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property CustomRightMargin() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property DeveloperTools() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property KeepUnsavedChanges() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    Public Shared ReadOnly Property RevModeBalloons() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
    ''' <summary>
    ''' Each property name must differ from all others, because the name alone selects the cached
    ''' instance.
    ''' </summary>
    Public Shared ReadOnly Property RevModeShowSimpleMarkup() As Word2013Registry(Of T)
        Get
            Return Word2013Registry(Of T).GetRegistryValue(Word2013Registry(Of T).WordKey, MethodBase.GetCurrentMethod().Name)
        End Get
    End Property
#End Region
End Class
