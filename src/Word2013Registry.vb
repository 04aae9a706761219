' Exposes one cached registry descriptor per setting name, each pairing a key path with a value
' name and handed to the AbstractRegistry base. Every public property passes its own getter name,
' obtained through MethodBase.GetCurrentMethod, to GetRegistryValue. GetRegistryValue normalizes
' the name with ToPropertyName and returns the instance stored for it, creating that instance on
' first request. Properties stored outside the default options key pass one of the other path
' constants explicitly. Because values is a Shared field of a generic class, each type argument T
' gets its own dictionary and its own set of instances.
Imports System.Reflection
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Microsoft Word 2013のレジストリを操作する責任を持つクラス
''' </summary>
''' <typeparam name="T">レジストリの書き込みを行ったアクションの型</typeparam>
Public Class Word2013Registry(Of T)
    Inherits AbstractRegistry(Of T)

    ''' <summary>
    ''' These are the key paths handed to the base constructor. WordKey is the default used by the
    ''' one-argument GetRegistryValue overload, and the other paths serve the properties that name
    ''' them explicitly.
    ''' </summary>
    Private Const WordKey As String = "Software\Microsoft\Office\15.0\Word\Options"
    Private Const DataKey As String = "Software\Microsoft\Office\15.0\Word\Data"
    Private Const ProofingTools As String = "Software\Microsoft\Shared Tools\Proofing Tools\1.0\Office"
    Private Const Toolbars As String = "Software\Microsoft\Office\15.0\Common\Toolbars\Word"
    Private Const SecurityKey As String = "Software\Microsoft\Office\15.0\Word\Security"
    Private Const FixedFormatKey As String = "Software\Microsoft\Office\15.0\Common\FixedFormat"
    Private Const IEKey As String = "Software\Microsoft\Internet Explorer"

    ''' <summary>
    ''' The cache is keyed by the normalized name alone, not by key path, so an instance keeps
    ''' whichever key path came with the first request for its name.
    ''' </summary>
    Private Shared values As Dictionary(Of String, Word2013Registry(Of T)) = New Dictionary(Of String, Word2013Registry(Of T))

    ''' <summary>
    ''' The constructor is private, so instances are created only by GetRegistryValue, and each
    ''' normalized name maps to a single instance per T.
    ''' </summary>
    Private Sub New(ByVal key As String, ByVal name As String)
        MyBase.New(key, name)
    End Sub

    Private Shared Function GetRegistryValue(name As String) As Word2013Registry(Of T)
        ' Names requested without a key path always resolve under WordKey.
        Return GetRegistryValue(WordKey, name)
    End Function

    ''' <summary>
    ''' The incoming name is normalized before both the lookup and the construction, so the stored
    ''' instance carries the normalized name rather than the raw getter name.
    ''' </summary>
    Private Shared Function GetRegistryValue(key As String, name As String) As Word2013Registry(Of T)
        name = ToPropertyName(name)
        If Not values.ContainsKey(name) Then
            Dim value As Word2013Registry(Of T) = New Word2013Registry(Of T)(key, name)
            values.Add(name, value)
        End If
        Return values(name)
    End Function

    Public Shared ReadOnly Property LivePreview As Word2013Registry(Of T)
        Get
            ' Inside a property getter, GetCurrentMethod returns the accessor method, whose Name
            ' has the form get_LivePreview, and ToPropertyName turns that into the cache key.
            ' Because the value name is derived from the property's own name, renaming a property
            ' changes what is passed to ToPropertyName.
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property AutosaveInterval As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property AutoWordSelect As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property WordSpellingOptions As Word2013Registry(Of T)
        Get
            ' Spelling options are read from the proofing tools path rather than the default
            ' options key.
            Return GetRegistryValue(ProofingTools, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowTabs As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowSpaces As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowParaMarks As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowHiddenText As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowCondHyphens As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowAnchors As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowOptBreaks As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ShowAllFormatting As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property DisableBootToOfficeStart As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ExpandHeadings As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property Ruler As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property AllowSelectionFloaties As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(Toolbars, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property Settings As Word2013Registry(Of T)
        Get
            ' Settings is read from the data key path, not from the options path.
            Return GetRegistryValue(DataKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property VBAWarnings As Word2013Registry(Of T)
        Get
            ' Both security-related properties share SecurityKey but are cached separately by
            ' name.
            Return GetRegistryValue(SecurityKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property AccessVBOM As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(SecurityKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property ViewFixedFormat As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(FixedFormatKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    Public Shared ReadOnly Property TypedURLs As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(IEKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    ' 10.4.1
    Public Shared ReadOnly Property CustomBottomMargin As Word2013Registry(Of T)
        Get
            ' WordKey is passed explicitly here, which has the same effect as the one-argument
            ' overload used by LivePreview.
            Return GetRegistryValue(WordKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    ' 10.4.1
    Public Shared ReadOnly Property CustomTopMargin As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(WordKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    ' 10.4.1
    Public Shared ReadOnly Property CustomLeftMargin As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(WordKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

    ' 10.4.1
    Public Shared ReadOnly Property CustomRightMargin As Word2013Registry(Of T)
        Get
            Return GetRegistryValue(WordKey, MethodBase.GetCurrentMethod.Name)
        End Get
    End Property

End Class
