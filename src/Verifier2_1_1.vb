' Reads the file located by SettingsWorker5_1_4.GetMSO1033aclInfo and passes when its raw bytes
' contain the length-prefixed UTF-16 form of targetName directly followed by the same form of
' targetText.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports Zalrovan.Mos.Mos2016.Core
Imports System.IO

''' <summary>
''' 確認クラス
''' </summary>    
Public Class Verifier2_1_1
    Inherits AbstractWordprocessingDocumentVerifier
    Private Const targetName As String = "ki"
    Private Const targetText As String = "キッズ幼稚園"
    Private ReadOnly UTF16 As Encoding = Encoding.GetEncoding(1200)

    Protected Overrides Function VerifyInner() As Boolean
        Dim aclInfo As FileInfo = SettingsWorker5_1_4.GetMSO1033aclInfo()
        Dim aclInfoBytes As Byte() = File.ReadAllBytes(aclInfo.FullName)

        Dim nameBytes As List(Of Byte) = ToBytesData(targetName)

        ' UTF16
        Dim bytes As List(Of Byte) = ToBytesData(targetText)
        nameBytes.AddRange(bytes)

        Return aclInfoBytes.Contains(nameBytes.ToArray())

    End Function

    ''' <summary>
    ''' Encodes the string as UTF-16 little-endian and puts four bytes in front: 0, 0, the character
    ''' count, 0. For "ki" this gives 00 00 02 00 6B 00 69 00.
    ''' </summary>
    Private Function ToBytesData(ByVal value As String) As List(Of Byte)

        Dim bytes As List(Of Byte) = UTF16.GetBytes(value).ToList()

        Dim count As Integer = value.Length

        bytes.Insert(0, CByte(0))
        bytes.Insert(1, CByte(0))
        bytes.Insert(2, CByte(count))
        bytes.Insert(3, CByte(0))

        Return bytes
    End Function
End Class
