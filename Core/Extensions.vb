Imports DocumentFormat.OpenXml
Imports System.Runtime.CompilerServices

''' <summary>The extensions that the verifiers call on sequences and bytes.</summary>
Public Module Extensions

    ''' <summary>The position of the item in the sequence, or -1 where it is absent.</summary>
    <Extension>
    Public Function IndexOf(Of T)(source As IEnumerable(Of T), item As T) As Integer
        Dim index = 0
        For Each element In source
            If Equals(element, item) Then Return index
            index += 1
        Next
        Return -1
    End Function

    ''' <summary>The position of the item among the element's children, or -1 where it is absent.</summary>
    <Extension>
    Public Function IndexOf(Of T As OpenXmlElement)(parent As OpenXmlElement, item As T) As Integer
        Return parent.ChildElements.IndexOf(item)
    End Function

    ''' <summary>True where the pattern occurs in the bytes.</summary>
    <Extension>
    Public Function Contains(bytes As Byte(), pattern As Byte()) As Boolean
        For start = 0 To bytes.Length - pattern.Length
            Dim found = True
            For i = 0 To pattern.Length - 1
                If bytes(start + i) <> pattern(i) Then
                    found = False
                    Exit For
                End If
            Next
            If found Then Return True
        Next
        Return False
    End Function

End Module
