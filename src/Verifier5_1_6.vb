' Checks text boxes inside the first block-level content control of the body by the alias of the
' content controls they contain. VerifyInner passes only when no text box there holds a control
' whose alias equals TargetAliasVal. VerifyInnerMistake passes only when each alias in
' AliasValList is still found in some text box.
Imports DocumentFormat.OpenXml.Validation
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Runtime.CompilerServices

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Wordprocessing

''' <summary>
''' テキストボックスの削除
''' </summary>
Public Class Verifier5_1_6
	Inherits AbstractWordprocessingDocumentVerifier

#Region "Variable"
       Private Const TargetAliasVal As String = "サブタイトル"

       ''' <summary>
       ''' The field is Shared, so the list is built on first access and reused by every instance.
       ''' </summary>
       Private Shared _aliasValList As List(Of String)
       Private ReadOnly Property AliasValList As List(Of String)
           Get
               If _aliasValList Is Nothing Then
                   _aliasValList = New List(Of String)
                   _aliasValList.Add("作成者")
                   _aliasValList.Add("要約")
                   _aliasValList.Add("タイトル")
               End If
               Return _aliasValList
           End Get
       End Property

#End Region

#Region "Method"
	''' <summary>
	''' 検証処理を実行する
	''' </summary>
	''' <returns>あっていればTrue</returns>
	Protected Overrides Function VerifyInner() As Boolean

		Dim workSdtBlock = WorkDocument.Body.Elements(Of SdtBlock).FirstOrDefault
		If workSdtBlock Is Nothing Then Return False
		'エイリアスの設定されているテキストボックス
		Dim workTextBoxContent = workSdtBlock.Descendants(Of TextBoxContent).FirstOrDefault(Function(t) t.Descendants(Of SdtAlias).FirstOrDefault(Function(s) s.Val.Value.Equals(TargetAliasVal)) IsNot Nothing)
		'1つでも見つかれば失敗
           If workTextBoxContent Is Nothing = False Then Return False

           Return True
       End Function

       Protected Overrides Function VerifyInnerMistake() As Boolean
           Dim workSdtBlock = WorkDocument.Body.Elements(Of SdtBlock).FirstOrDefault
           If workSdtBlock Is Nothing Then Return False
           ' A single missing alias returns False, so all three must be present.
           For Each aliasVal In AliasValList
               Dim workTextBoxContent = workSdtBlock.Descendants(Of TextBoxContent).FirstOrDefault(Function(t) t.Descendants(Of SdtAlias).FirstOrDefault(Function(s) s.Val.Value.Equals(aliasVal)) IsNot Nothing)
               If workTextBoxContent Is Nothing Then Return False
           Next
           Return True
       End Function
#End Region
   End Class
