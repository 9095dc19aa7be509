' Groups live program rows in an Xceed DataGrid. GroupNameFromItem turns each LiveProgramViewModel
' into a Japanese group label, and the nested comparer orders those labels when groups are sorted.
' Three flags pull alerted, off-air and alert-target programs into their own groups before the
' ProgramGroup setting is consulted. The comparer ranks labels through a fixed table, so the
' labels returned here and the table keys must be spelled alike. One comparer instance is shared
' by every description.
Imports System.Globalization
Imports Alsario.NamaAlert.Model
Imports Alsario.NamaAlert.ViewModel
Imports Xceed.Wpf.DataGrid

Namespace NamaAlert.Grouping
    Public Class ProgramGroupDescription
        Inherits DataGridGroupDescription
        ''' <summary>
        ''' These flags are set only by the four-argument constructor; the other constructors leave
        ''' them False and ProgramGroup at its default.
        ''' </summary>
        Private _groupByAlertedProgram As Boolean
        Private _groupByAlertTarget As Boolean
        Private _groupByOffAir As Boolean
        Private ProgramGroup As ProgramGroup

        ''' <summary>
        ''' The table inside this comparer is filled in its constructor and only read afterwards.
        ''' </summary>
        Private Shared GroupComparer As New DataGroupComparer()


        Public Sub New(group As ProgramGroup, groupByAlertedProgram As Boolean, groupByAlertTarget As Boolean, groupByOffAir As Boolean)
            ' Grouping is keyed on the name Group, while the label itself comes from
            ' GroupNameFromItem.
            Me.PropertyName = "Group"
            Me._groupByAlertedProgram = groupByAlertedProgram
            Me._groupByAlertTarget = groupByAlertTarget
            Me._groupByOffAir = groupByOffAir
            Me.ProgramGroup = group
            Me.SortComparer = GroupComparer
        End Sub

        Public Sub New()
            Me.SortComparer = GroupComparer
        End Sub

        Public Sub New(propertyName As String)
            MyBase.New(propertyName)
            Me.SortComparer = GroupComparer
        End Sub

        ''' <summary>
        ''' アイテムのグループ名を決定します。
        ''' </summary>
        Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As CultureInfo) As Object
            ' Items that are not LiveProgramViewModel get the empty string as their group name.
            Dim groupName As String = ""
            Try
                Dim program = TryCast(item, LiveProgramViewModel)
                If (program Is Nothing)
                    Return groupName
                End If
                ' The checks run in this order, so an alerted program that is also off air is
                ' grouped under アラート, not オフエア.
                If (Me._groupByAlertedProgram AndAlso program.IsAlerted)
                    Return "アラート"
                ElseIf (Me._groupByOffAir AndAlso Not program.IsOnAir)
                    Return "オフエア"
                ElseIf (Me._groupByAlertTarget AndAlso program.Station.IsAlertTarget)
                    Return "通知対象"
                End If
                Select Case ProgramGroup
                    Case ProgramGroup.Station
                        Select Case (program.Station.Kind)
                            Case StationKind.Channel
                                groupName = "チャンネル"
                            Case StationKind.Community
                                groupName = "ユーザー放送"
                        End Select
                        Exit Select
                    Case ProgramGroup.Face
                        If (program.IsFace)
                            groupName = "顔出し あり"
                        Else
                            groupName = "顔出し なし"
                        End If
                        Exit Select

                    Case ProgramGroup.MemberOnly
                        If (program.IsMemberOnly)
                            groupName = "限定"
                        Else
                            groupName = "公開"
                        End If
                        Exit Select

                    ' Channel programs share the チャンネル group, and other programs are grouped by
                    ' their official tag text, which the comparer ranks only if it is a listed
                    ' tag.
                    Case ProgramGroup.OfficialTag
                        If (program.Station.Kind = StationKind.Channel)
                            groupName = "チャンネル"
                        Else
                            groupName = program.OfficialTag
                        End If

                    Case ProgramGroup.Rating
                        ' A rating of 3 yields 星3, which the comparer ranks 12; a rating of zero
                        ' or below falls into 評価なし.
                        If (program.Station.Rating > 0)
                            groupName = "星" & program.Station.Rating.ToString(CultureInfo.InvariantCulture)
                        Else
                            groupName = "評価なし"
                        End If
                        Exit Select
                End Select
                ' Any case left without a label, such as a station kind other than the two listed
                ' or an empty tag, ends up as 未分類.
                If (groupName = "")
                    groupName = "未分類"
                End If
            Catch ex As InvalidCastException
            End Try
            Return groupName
        End Function

        Private Class DataGroupComparer
            Implements IComparer

            ''' <summary>
            ''' Maps each known label to a rank where lower sorts first; several labels share a
            ''' rank.
            ''' </summary>
            Private NameDictionary As Dictionary(Of String, Integer)

            Public Sub New()
                NameDictionary = New Dictionary(Of String, Integer)()
                ' 比較対象に初めから存在している場合
                NameDictionary.Add("アラート", 0)
                NameDictionary.Add("通知対象", 1)
                NameDictionary.Add("顔出し あり", 10)
                NameDictionary.Add("顔出し なし", 11)
                NameDictionary.Add("公開", 10)
                NameDictionary.Add("限定", 11)
                NameDictionary.Add("チャンネル", 10)
                NameDictionary.Add("ユーザー放送", 11)
                NameDictionary.Add("一般(その他)", 11)
                NameDictionary.Add("政治", 12)
                NameDictionary.Add("動物", 13)
                NameDictionary.Add("料理", 14)
                NameDictionary.Add("演奏してみた", 15)
                NameDictionary.Add("歌ってみた", 16)
                NameDictionary.Add("踊ってみた", 17)
                NameDictionary.Add("講座", 18)
                NameDictionary.Add("ゲーム実況", 19)
                NameDictionary.Add("動画紹介・リクエスト", 20)
                NameDictionary.Add("R18", 21)

                NameDictionary.Add("星5", 10)
                NameDictionary.Add("星4", 11)
                NameDictionary.Add("星3", 12)
                NameDictionary.Add("星2", 13)
                NameDictionary.Add("星1", 14)
                NameDictionary.Add("評価なし", 15)
                ' オフエア ranks 999, above the 50 given to unlisted labels, so off-air groups sort
                ' after everything else.
                NameDictionary.Add("オフエア", 999)
            End Sub

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Dim lName As String = CStr(x)
                Dim lOrder As Integer
                Dim rName As String = CStr(y)
                Dim rOrder As Integer
                ' A label missing from the table ranks 50, after every listed label except オフエア;
                ' for example, 限定 (11) against an unlisted tag (50) returns -1.
                If (NameDictionary.ContainsKey(lName) AndAlso NameDictionary.ContainsKey(rName))
                    lOrder = NameDictionary(lName)
                    rOrder = NameDictionary(rName)
                ElseIf (NameDictionary.ContainsKey(lName))
                    lOrder = NameDictionary(lName)
                    rOrder = 50
                ElseIf (NameDictionary.ContainsKey(rName))
                    lOrder = 50
                    rOrder = NameDictionary(rName)
                Else
                    ' Two unlisted labels, such as 未分類 and an unknown tag, fall back to an ordinal
                    ' string comparison.
                    Return String.Compare(lName, rName, CultureInfo.CurrentCulture, CompareOptions.Ordinal)
                End If
                If (lOrder > rOrder)
                    Return 1
                ElseIf (lOrder < rOrder)
                    Return -1
                End If
                ' Labels that share a rank compare as equal.
                Return 0
            End Function
        End Class
    End Class
End Namespace
