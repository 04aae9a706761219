' Reads the dictionary file located by SettingsWorker5_1_4 and tests with Contains whether its
' bytes include the combined record for the name and text constants. ToBytesData encodes each
' string as a four-byte header followed by UTF-16 little-endian characters, name first, then text.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 辞書の追加
''' </summary>
Public Class Verifier5_1_4
	Inherits AbstractWordprocessingDocumentVerifier

#Region "Constant/ReadOnly"
	Private Const targetName As String = "pg"
	Private Const targetText As String = "プログラム"
	Private ReadOnly UTF16 As System.Text.Encoding = System.Text.Encoding.GetEncoding(1200)
#End Region

#Region "Method"
	''' <summary>
	''' 検証処理を実行する
	''' </summary>
	''' <returns>あっていればTrue</returns>
	Protected Overrides Function VerifyInner() As Boolean
           '辞書ファイルのバイトデータを取得
           Dim dicData() = System.IO.File.ReadAllBytes((SettingsWorker5_1_4.GetMSO1033aclInfo.FullName))

           Dim targetByteData = ToBytesData(targetName)
           targetByteData.AddRange(ToBytesData(targetText))
           Return dicData.Contains(targetByteData.ToArray)

	End Function
	''' <summary>
	''' 文字列型をバイトに変換
	''' </summary>
	''' <param name="value">入力文字</param>
	''' <returns>バイトデータ（ヘッダ付き）</returns>
	Private Function ToBytesData(ByVal value As String) As List(Of Byte)
		Dim toList = UTF16.GetBytes(value).ToList
		Dim count = value.Length
		' The header is 0, 0, character count, 0; for "プログラム" the count byte is 5 although the
		' text takes 10 bytes.
		toList.Insert(0, 0)
		toList.Insert(1, 0)
		toList.Insert(2, count)
		toList.Insert(3, 0)
		Return toList
	End Function

#End Region
End Class
