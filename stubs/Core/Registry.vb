' Working replacement of the framework assembly Zalrovan.Mos.Mos2016.Core, which the plug-in is
' built on and which is not here. Each file holds only the members that the plug-in calls.
' This file: the registry handles, read and written under HKEY_CURRENT_USER.
Imports Microsoft.Win32

''' <summary>One registry value: the name under HKEY_CURRENT_USER\key.</summary>
Public MustInherit Class AbstractRegistry(Of T)
    Private ReadOnly key As String
    Private ReadOnly name As String

    Protected Sub New(key As String, name As String)
        Me.key = key
        Me.name = name
    End Sub

    ''' <summary>The property name of a getter's method name: "get_X" gives "X".</summary>
    Public Shared Function ToPropertyName(methodName As String) As String
        If methodName.StartsWith("get_") Then Return methodName.Substring(4)
        Return methodName
    End Function

    ''' <summary>Reads the value now; an absent key or value reads as T's default.</summary>
    Public Function GetRegistoryInfo() As RegistoryInfo(Of T)
        Using registryKey = Registry.CurrentUser.OpenSubKey(key)
            Dim value = If(registryKey Is Nothing, Nothing, registryKey.GetValue(name))
            If value Is Nothing Then Return New RegistoryInfo(Of T)(Nothing)
            Return New RegistoryInfo(Of T)(CType(Convert.ChangeType(value, GetType(T)), T))
        End Using
    End Function

    ''' <summary>Writes the value, creating the key when it is missing.</summary>
    Public Sub SetValueToRegistry(value As T)
        Using registryKey = Registry.CurrentUser.CreateSubKey(key)
            registryKey.SetValue(name, value)
        End Using
    End Sub
End Class

''' <summary>A value read from the registry.</summary>
Public Class RegistoryInfo(Of T)
    Public ReadOnly Property Value As T

    Public Sub New(value As T)
        Me.Value = value
    End Sub
End Class
