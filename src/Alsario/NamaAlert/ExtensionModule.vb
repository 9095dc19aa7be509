' Normalizes text for search comparison and positions dialogs. ToNormalize folds text according to
' the search options, using ToAsciiAlphanumeric and the KanaConverter library. MoveToCenter places
' an owned dialog over its owner and then pulls it back inside the working area of the owner's
' monitor.
Imports System.Text
Imports System.Windows
Imports System.Windows.Interop
Imports Microsoft.International.Converters
Imports Alsario.NamaAlert.ViewModel.UISettings

Namespace NamaAlert
    Public Module ExtensionModule

        ''' <summary>
        ''' 全角英数字を半角英数字に変換し、その他の文字を大文字にします。
        ''' </summary>
        ''' <param name="text">文字列</param>
        Public Function ToAsciiAlphanumeric(text As String) As String
            Dim builder As New StringBuilder()
            Dim c As Char
            Dim index As Integer
            For Each c In text
                ' The position of c in the fullwidth table selects the character at the same
                ' position in the halfwidth table, so both tables must keep the same order and
                ' length; for example, fullwidth Ｂ at index 1 becomes B.
                index = "ＡＢＣＤＥＦＧＨＩＪＫＬＭＮＯＰＱＲＳＴＵＶＷＸＹＺａｂｃｄｅｆｇｈｉｊｋｌｍｎｏｐｑｒｓｔｕｖｗｘｙｚ０１２３４５６７８９".IndexOf(c)
                If (index >= 0)
                    builder.Append("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789".Chars(index))
                Else
                    ' Characters outside the table are upper-cased, so ASCII b becomes B, while
                    ' fullwidth ｂ maps to lowercase b above.
                    builder.Append(Char.ToUpperInvariant(c))
                End If
            Next
            Return builder.ToString()
        End Function

        ''' <summary>
        ''' 文字列を正規化します。
        ''' </summary>
        ''' <param name="text">文字列</param>
        ''' <param name="searchOptions">正規化オプション</param>
        <System.Runtime.CompilerServices.Extension()>
        Public Function ToNormalize(text As String, searchOptions As SearchOptionsViewModel) As String
            ' A regular expression pattern is returned unchanged, so none of the folding below
            ' alters its syntax.
            If (searchOptions.UseRegEx)
                Return text
            End If
            If (searchOptions.IgnoreHalfwidth OrElse searchOptions.IgnoreKana)
                ' Fullwidth letters and digits are narrowed and halfwidth katakana widened before
                ' the kana step below, so width variants converge.
                text = KanaConverter.HalfwidthKatakanaToKatakana(ToAsciiAlphanumeric(text))
            End If
            If (searchOptions.IgnoreCase)
                text = text.ToUpperInvariant()
            End If
            If (searchOptions.IgnoreKana)
                ' Katakana are turned into hiragana, so text written in either script normalizes
                ' to the same string.
                text = KanaConverter.KatakanaToHiragana(text)
            End If
            Return text
        End Function

        <System.Runtime.CompilerServices.Extension()>
        Public Sub MoveToCenter(dialog As Window)
            Dim parentWindow As Window = dialog.Owner
            If (parentWindow Is Nothing)
                Return
            End If
            ' ActualWidth and ActualHeight are zero before layout, so the dialog must already be
            ' measured; for example, an owner at Left 100 and 800 wide with a 400-wide dialog
            ' gives Left 300.
            Dim left As Double = parentWindow.Left + (parentWindow.ActualWidth - dialog.ActualWidth) / 2
            Dim top As Double = parentWindow.Top + (parentWindow.ActualHeight - dialog.ActualHeight) / 2
            dialog.Left = left
            dialog.Top = top
            Dim helper As New WindowInteropHelper(parentWindow)
            Dim handle As IntPtr = helper.Handle
            ' Each axis checks the near edge of this working area first and the far edge only when
            ' the near edge holds.
            Dim screen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.FromHandle(handle)
            If (dialog.Left < screen.WorkingArea.Left)
                dialog.Left = screen.WorkingArea.Left
            ElseIf (dialog.Left + dialog.ActualWidth > screen.WorkingArea.Left + screen.WorkingArea.Width)
                dialog.Left = (screen.WorkingArea.Left + screen.WorkingArea.Width) - dialog.ActualWidth
            End If
            If (dialog.Top < screen.WorkingArea.Top)
                dialog.Top = screen.WorkingArea.Top
            ElseIf (dialog.Top + dialog.ActualHeight > screen.WorkingArea.Top + screen.WorkingArea.Height)
                dialog.Top = (screen.WorkingArea.Top + screen.WorkingArea.Height) - dialog.ActualHeight
            End If
        End Sub

    End Module
End Namespace
