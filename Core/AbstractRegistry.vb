Imports Microsoft.Win32

''' <summary>A value of the current user's registry, named by a key and a value name.</summary>
Public MustInherit Class AbstractRegistry(Of T)

    Public ReadOnly Property Key As String
    Public ReadOnly Property Name As String

    Protected Sub New(key As String, name As String)
        Me.Key = key
        Me.Name = name
    End Sub

    ''' <summary>The value's name of a property getter: get_ShowTabs gives ShowTabs.</summary>
    Protected Shared Function ToPropertyName(methodName As String) As String
        Return If(methodName.StartsWith("get_"), methodName.Substring(4), methodName)
    End Function

    ''' <summary>Reads the value now; an absent key or value gives the default of T.</summary>
    Public Function GetRegistoryInfo() As RegistryInfo
        Using subKey = Registry.CurrentUser.OpenSubKey(Key)
            Dim value = subKey?.GetValue(Name)
            Return New RegistryInfo(If(value Is Nothing, Nothing, CType(value, T)))
        End Using
    End Function

    Public Class RegistryInfo
        Public ReadOnly Property Value As T

        Public Sub New(value As T)
            Me.Value = value
        End Sub
    End Class

End Class
