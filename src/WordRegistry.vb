Imports Microsoft.Office.Interop.Word

Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Picks the 15.0 or the 16.0 handle each time a property is read. The AbstractRegistry(Of T)
''' return type keeps callers from depending on which class answered.
''' </summary>
Public Class WordRegistry(Of T)
    ''' <summary>
    ''' False unless set, so every property returns the 16.0 handle by default. The flag is
    ''' shared per constructed type: setting WordRegistry(Of Integer).Has2013 leaves
    ''' WordRegistry(Of String).Has2013 unchanged. The flag is checked on every read, so
    ''' changing it redirects later reads. Handles obtained before the change keep their
    ''' original version's key.
    ''' </summary>
    Public Shared Property Has2013 As Boolean

    ''' <summary>
    ''' The getter reads Has2013 exactly once, so a single call returns a handle from one version
    ''' class only. If the flag changes while the call is running, only later reads are affected.
    ''' </summary>
    Public Shared ReadOnly Property LivePreview() As AbstractRegistry(Of T)
        Get
            ' Both version classes cache their handles, so repeated reads here return the same
            ' instance while Has2013 stays the same.
            If Has2013 Then Return Word2013Registry(Of T).LivePreview
            ' This branch runs whenever Has2013 is False, including before anything sets it. The
            ' 16.0 class therefore answers unless a caller has set the flag for this exact T.
            Return Word2016Registry(Of T).LivePreview
        End Get
    End Property

    ''' <summary>
    ''' Example: with WordRegistry(Of Integer).Has2013 = True, WordRegistry(Of
    ''' Integer).AutosaveInterval returns Word2013Registry(Of Integer).AutosaveInterval.
    ''' WordRegistry(Of String).AutosaveInterval still returns Word2016Registry(Of
    ''' String).AutosaveInterval.
    ''' </summary>
    Public Shared ReadOnly Property AutosaveInterval() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).AutosaveInterval
            Return Word2016Registry(Of T).AutosaveInterval
        End Get
    End Property

    ''' <summary>
    ''' T is passed unchanged to whichever version class answers, so the caller's type argument
    ''' fixes the handle's value type. Each version member must be convertible to
    ''' AbstractRegistry(Of T) for this getter to compile.
    ''' </summary>
    Public Shared ReadOnly Property AutoWordSelect() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).AutoWordSelect
            Return Word2016Registry(Of T).AutoWordSelect
        End Get
    End Property

    ''' <summary>
    ''' Both branches address the same proofing key path. Only the handle object returned
    ''' differs.
    ''' </summary>
    Public Shared ReadOnly Property WordSpellingOptions() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).WordSpellingOptions
            Return Word2016Registry(Of T).WordSpellingOptions
        End Get
    End Property

    ''' <summary>
    ''' The Show* properties that follow are each dispatched separately. A caller that reads several
    ''' of them should leave Has2013 unchanged across those reads, or the handles will come from
    ''' different versions.
    ''' </summary>
    Public Shared ReadOnly Property ShowTabs() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowTabs
            Return Word2016Registry(Of T).ShowTabs
        End Get
    End Property

    Public Shared ReadOnly Property ShowSpaces() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowSpaces
            Return Word2016Registry(Of T).ShowSpaces
        End Get
    End Property

    Public Shared ReadOnly Property ShowParaMarks() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowParaMarks
            Return Word2016Registry(Of T).ShowParaMarks
        End Get
    End Property

    ''' <summary>
    ''' ShowHiddenText follows the same two-line pattern: the 2013 branch when the flag is set,
    ''' otherwise the 2016 member of the same name.
    ''' </summary>
    Public Shared ReadOnly Property ShowHiddenText() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowHiddenText
            Return Word2016Registry(Of T).ShowHiddenText
        End Get
    End Property

    Public Shared ReadOnly Property ShowCondHyphens() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowCondHyphens
            Return Word2016Registry(Of T).ShowCondHyphens
        End Get
    End Property

    Public Shared ReadOnly Property ShowAnchors() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowAnchors
            Return Word2016Registry(Of T).ShowAnchors
        End Get
    End Property

    Public Shared ReadOnly Property ShowOptBreaks() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowOptBreaks
            Return Word2016Registry(Of T).ShowOptBreaks
        End Get
    End Property

    ''' <summary>
    ''' ShowAllFormatting is a handle of its own. Nothing in this class derives it from the
    ''' individual Show* handles above or keeps it consistent with them.
    ''' </summary>
    Public Shared ReadOnly Property ShowAllFormatting() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ShowAllFormatting
            Return Word2016Registry(Of T).ShowAllFormatting
        End Get
    End Property

    ''' <summary>
    ''' Like every property here, this one holds no state. Each read goes back to the version class,
    ''' so callers may keep the returned handle or re-read the property as they prefer.
    ''' </summary>
    Public Shared ReadOnly Property DisableBootToOfficeStart() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).DisableBootToOfficeStart
            Return Word2016Registry(Of T).DisableBootToOfficeStart
        End Get
    End Property

    Public Shared ReadOnly Property ExpandHeadings() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ExpandHeadings
            Return Word2016Registry(Of T).ExpandHeadings
        End Get
    End Property

    ''' <summary>
    ''' A new setting is added by copying this two-line pattern. Both Word2013Registry(Of T) and
    ''' Word2016Registry(Of T) must expose a member of that name, or the getter will not compile.
    ''' </summary>
    Public Shared ReadOnly Property Ruler() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).Ruler
            Return Word2016Registry(Of T).Ruler
        End Get
    End Property

    Public Shared ReadOnly Property AllowSelectionFloaties() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).AllowSelectionFloaties
            Return Word2016Registry(Of T).AllowSelectionFloaties
        End Get
    End Property

    ''' <summary>
    ''' Settings is read from the Data key of the chosen version, not Options.
    ''' </summary>
    Public Shared ReadOnly Property Settings() As AbstractRegistry(Of T)
        Get
            ' Settings uses the same Has2013 flag as the other properties. Changing the flag moves
            ' its next read to the other version together with all of them.
            If Has2013 Then Return Word2013Registry(Of T).Settings
            Return Word2016Registry(Of T).Settings
        End Get
    End Property

    ''' <summary>
    ''' Security values come from the chosen version's Security key.
    ''' </summary>
    Public Shared ReadOnly Property VBAWarnings() As AbstractRegistry(Of T)
        Get
            ' VBAWarnings and AccessVBOM are separate reads. Nothing here ties them together, so
            ' read both under the same Has2013 value when they are used as a pair.
            If Has2013 Then Return Word2013Registry(Of T).VBAWarnings
            Return Word2016Registry(Of T).VBAWarnings
        End Get
    End Property

    Public Shared ReadOnly Property AccessVBOM() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).AccessVBOM
            Return Word2016Registry(Of T).AccessVBOM
        End Get
    End Property

    ''' <summary>
    ''' ViewFixedFormat is dispatched like the rest; no version-specific handling happens in this
    ''' class.
    ''' </summary>
    Public Shared ReadOnly Property ViewFixedFormat() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).ViewFixedFormat
            Return Word2016Registry(Of T).ViewFixedFormat
        End Get
    End Property

    ''' <summary>
    ''' Both branches address the same browser key path. Only the handle object returned
    ''' differs.
    ''' </summary>
    Public Shared ReadOnly Property TypedURLs() As AbstractRegistry(Of T)
        Get
            ' TypedURLs still follows Has2013, even though the key path does not change with the
            ' version. That is why a flag change can replace the returned object here too.
            If Has2013 Then Return Word2013Registry(Of T).TypedURLs
            Return Word2016Registry(Of T).TypedURLs
        End Get
    End Property

    ''' <summary>
    ''' The four Custom*Margin properties are independent reads. Set Has2013 before reading any of
    ''' them so that all four margins come from one version class.
    ''' </summary>
    Public Shared ReadOnly Property CustomBottomMargin() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).CustomBottomMargin
            Return Word2016Registry(Of T).CustomBottomMargin
        End Get
    End Property

    Public Shared ReadOnly Property CustomTopMargin() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).CustomTopMargin
            Return Word2016Registry(Of T).CustomTopMargin
        End Get
    End Property

    Public Shared ReadOnly Property CustomLeftMargin() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).CustomLeftMargin
            Return Word2016Registry(Of T).CustomLeftMargin
        End Get
    End Property

    Public Shared ReadOnly Property CustomRightMargin() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).CustomRightMargin
            Return Word2016Registry(Of T).CustomRightMargin
        End Get
    End Property

    ''' <summary>
    ''' DeveloperTools does no checking of its own. Whatever the selected version class returns,
    ''' including Nothing, is passed straight back to the caller.
    ''' </summary>
    Public Shared ReadOnly Property DeveloperTools() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).DeveloperTools
            Return Word2016Registry(Of T).DeveloperTools
        End Get
    End Property

    ''' <summary>
    ''' KeepUnsavedChanges picks its version at the moment of the read, just like the others.
    ''' </summary>
    Public Shared ReadOnly Property KeepUnsavedChanges() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).KeepUnsavedChanges
            Return Word2016Registry(Of T).KeepUnsavedChanges
        End Get
    End Property

    ''' <summary>
    ''' RevModeBalloons and RevModeShowSimpleMarkup are dispatched separately. Read them under one
    ''' Has2013 value if they are used together.
    ''' </summary>
    Public Shared ReadOnly Property RevModeBalloons() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).RevModeBalloons
            Return Word2016Registry(Of T).RevModeBalloons
        End Get
    End Property

    ''' <summary>
    ''' This is the last dispatching property. Each property in this class returns the 2013 member
    ''' only when Has2013 is True and the 2016 member otherwise.
    ''' </summary>
    Public Shared ReadOnly Property RevModeShowSimpleMarkup() As AbstractRegistry(Of T)
        Get
            If Has2013 Then Return Word2013Registry(Of T).RevModeShowSimpleMarkup
            Return Word2016Registry(Of T).RevModeShowSimpleMarkup
        End Get
    End Property
End Class
