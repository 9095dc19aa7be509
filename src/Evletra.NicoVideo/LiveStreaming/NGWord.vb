' Represents one filter entry for live-stream text, and for word entries turns its source text
' into a .NET regular expression stored in RegExPattern. The constructor takes one of three paths:
' it builds a pattern that ignores width, case and kana script with BuildRegExPattern, keeps the
' given regex unchanged, or escapes the text literally. BuildRegExPattern walks the source one
' character at a time and looks each character up in three shared tables that are built once,
' before the class is first used. It then joins the per-character pieces with an optional run of
' half-width or full-width spaces. Equality and hashing use only the five constructor arguments,
' never the derived pattern.
Imports System.Text
Imports System.Text.RegularExpressions


Namespace LiveStreaming
    ''' <summary>
    ''' Every public property is read-only. RegExPattern is assigned by the constructor, but it is
    ''' Friend with a setter, so other code in the same assembly can still overwrite it.
    ''' </summary>
    Public Class NGWord

        ''' <summary>
        ''' Kind of entry. Only NGWordSourceType.Word gets a RegExPattern from the constructor;
        ''' every other kind leaves it Nothing.
        ''' </summary>
        Private _SourceType As NGWordSourceType
        Private _Source As String
        ''' <summary>
        ''' Registration time as a Unix timestamp. It takes part in Equals and GetHashCode, so two
        ''' entries with the same text but different times are distinct.
        ''' </summary>
        Private _RegisteredUnixTime As Int64
        ''' <summary>
        ''' When True the source is used as a regular expression, unless escaping it would leave it
        ''' unchanged; see the constructor.
        ''' </summary>
        Private _SourceIsRegEx As Boolean
        ''' <summary>
        ''' Asks for the width- and kana-insensitive pattern. It is consulted only when
        ''' SourceIsRegEx is False.
        ''' </summary>
        Private _SourceNeedNormalization As Boolean

        ''' <summary>
        ''' Maps one character either to the body of a character class (for example 'カ' to 'カかｶ',
        ''' later wrapped as [カかｶ]) or, for voiced and semi-voiced kana, to a complete parenthesised
        ''' alternation. Shared fields are initialised in declaration order before any constructor
        ''' runs, so all three tables are ready when BuildRegExPattern is called.
        ''' </summary>
        Private Shared RegExTable As Dictionary(Of Char, String) = InitializeRegExTable()
        ' ﾞは「上位項目の存在を要求する」という性質上 ( ﾅﾞ というコードのデータはなく、 ナﾞ を1文字のデータとして表現している)
        ' かなり特殊な RegEx で表記する必要がある
        Private Shared VoicedSoundMarkRegExTable As Dictionary(Of Char, String) = InitializeVoicedSoundMarkRegExTable()
        ''' <summary>
        ''' Same idea for the semi-voiced mark: a half-width ﾊ to ﾎ followed by ﾟ becomes one
        ''' alternation such as ([ぱパ]|ﾊﾟ).
        ''' </summary>
        Private Shared SemiVoicedSoundMarkRegExTable As Dictionary(Of Char, String) = InitializeSemiVoicedSoundMarkRegExTable()

        Public ReadOnly Property SourceType As NGWordSourceType
            Get
                Return _SourceType
            End Get
        End Property

        Public ReadOnly Property Source As String
            Get
                Return _Source
            End Get
        End Property

        Public ReadOnly Property RegisteredUnixTime As Int64
            Get
                Return _RegisteredUnixTime
            End Get
        End Property

        Public ReadOnly Property SourceIsRegEx As Boolean
            Get
                Return _SourceIsRegEx
            End Get
        End Property

        Public ReadOnly Property SourceNeedNormalization As Boolean
            Get
                Return _SourceNeedNormalization
            End Get
        End Property

        ''' <summary>
        ''' Stores the five values, then derives RegExPattern for Word entries only. Escaping is
        ''' used as the test for whether a regex source contains anything special. Regex.Escape
        ''' leaves plain letters and kana alone but rewrites metacharacters, spaces and '#'. So a
        ''' "regex" such as 'abc' is treated as an ordinary word and gets the normalised pattern,
        ''' while 'a.c' or 'a c' is kept verbatim.
        ''' </summary>
        Public Sub New(sourceType As NGWordSourceType, source As String, sourceIsRegEx As Boolean, sourceNeedNormalization As Boolean, registeredUnixTime As Int64)
            Me._SourceType = sourceType
            Me._Source = source
            Me._SourceIsRegEx = sourceIsRegEx
            Me._SourceNeedNormalization = sourceNeedNormalization
            Me._RegisteredUnixTime = registeredUnixTime

            If sourceType = NGWordSourceType.Word Then
                If Not sourceIsRegEx AndAlso sourceNeedNormalization Then

                    ' RegExPattern の生成

                    Me.RegExPattern = BuildRegExPattern(Me)

                ElseIf sourceIsRegEx Then

                    ' エスケープの必要がなければ
                    If System.Text.RegularExpressions.Regex.Escape(source) = source Then

                        ' RegExPattern を自動で生成

                        Me.RegExPattern = BuildRegExPattern(Me)

                    Else

                        ' そうでなければ、RegExPattern はソースのまま

                        Me.RegExPattern = source

                    End If

                Else

                    ' Plain text without normalisation: the source is matched literally, character
                    ' for character, with no tolerance for inserted spaces or for width and case
                    ' variants.
                    Me.RegExPattern = System.Text.RegularExpressions.Regex.Escape(source)

                End If
            End If
            ' 生主なので実装は後回し

        End Sub

        ''' <summary>
        ''' An exact runtime type match is required, so an instance of a derived class never equals
        ''' a base instance, which keeps the comparison symmetric. RegExPattern is left out because
        ''' the constructor derives it from the compared fields.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean

            If obj Is Nothing OrElse Not obj.GetType Is Me.GetType Then
                Return False
            End If

            ' The type check above guarantees this cast succeeds.
            Dim other As NGWord = DirectCast(obj, NGWord)
            Return other.SourceType = Me.SourceType AndAlso _
                other.Source = Me.Source AndAlso _
                other.SourceIsRegEx = Me.SourceIsRegEx AndAlso _
                other.SourceNeedNormalization = Me.SourceNeedNormalization AndAlso _
                other.RegisteredUnixTime = Me.RegisteredUnixTime

        End Function

        ''' <summary>
        ''' XORs the hashes of the same five members that Equals compares, so equal entries hash
        ''' alike. Source is dereferenced here, so this method requires a Source that is not
        ''' Nothing.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me.SourceType.GetHashCode() Xor Me.Source.GetHashCode() Xor Me.SourceIsRegEx.GetHashCode() Xor Me.SourceNeedNormalization.GetHashCode() Xor Me.RegisteredUnixTime.GetHashCode()
        End Function

        ''' <summary>
        ''' Pattern used to match text for this entry. It is set by the constructor for Word entries
        ''' and stays Nothing for every other source type.
        ''' </summary>
        Friend Property RegExPattern As String

        Private Shared Function BuildRegExPattern(word As NGWord) As String

            Dim sb As New StringBuilder
            ' The trailing space is a sentinel, so str.Chars(i + 1) always exists. The loop stops
            ' at Length - 2, the last real character, so the sentinel itself is never emitted.
            Dim str As String = word.Source + " "

            For i As Integer = 0 To str.Length - 2
                Dim ch As Char = str.Chars(i)
                ' 次の文字も取り出す
                Dim nch As Char = str.Chars(i + 1)
                ' The mark checks must come before the RegExTable lookup. Otherwise ｶ would become
                ' [カかｶ] and ﾞ would be escaped as a separate unit, and the pattern would no longer
                ' match が or ガ.
                If nch = "ﾞ" AndAlso VoicedSoundMarkRegExTable.ContainsKey(ch) Then

                    ' ﾞの時の処理
                    ' ｶﾞ、のテーブルがあればそれを追加
                    '
                    ' 次のコードは対応の文字に巻き込めるため、次の次の文字を処理するように

                    sb.Append(VoicedSoundMarkRegExTable(ch) + "[ 　]*")

                    ' Skips the mark already consumed with ch. A change to the loop variable in a
                    ' VB For loop carries over, and the loop's own step then moves past the mark.
                    ' If the mark is the last real character, i passes the bound and the loop
                    ' ends.
                    i += 1

                    Continue For

                End If

                ' A ﾟ after ﾊ, ﾋ, ﾌ, ﾍ or ﾎ is merged the same way. Both checks can never apply at
                ' once, because nch is a single character.
                If nch = "ﾟ" AndAlso SemiVoicedSoundMarkRegExTable.ContainsKey(ch) Then

                    ' ﾟの時の処理
                    ' ﾊﾟ、のテーブルがあればそれを追加
                    '
                    ' 次のコードは対応の文字に巻き込めるため、次の次の文字を処理するように

                    sb.Append(SemiVoicedSoundMarkRegExTable(ch) + "[ 　]*")

                    i += 1

                    Continue For

                End If

                ' Table characters expand to their full-width, half-width, hiragana, katakana and
                ' upper- or lower-case siblings; for example, 'ｷ' becomes '[キきｷ]'. Characters
                ' found in no table, such as kanji, fall to the escape branch and match only
                ' themselves.
                If RegExTable.ContainsKey(ch) Then

                    ' すでに RegEx がビルド済みのものは、すでにカッコで囲われている
                    ' さらに追加で、文字の後段に任意のスペース文字を許すコードを挿入する
                    If RegExTable(ch).StartsWith("(") Then

                        ' Entries starting with '(' are whole alternations for voiced kana.
                        ' Wrapping them in brackets would turn them into a character class of
                        ' their individual symbols.
                        sb.Append(RegExTable(ch) + "[ 　]*")

                    Else

                        ' まだビルドされていないものは、カッコで囲っておく
                        ' 後段の任意のスペース文字を許すコードを挿入

                        sb.Append("[" + RegExTable(ch) + "][ 　]*")

                    End If

                Else

                    ' エスケープし、追加
                    ' 後段の任意のスペース文字を許すコードを挿入

                    sb.Append(System.Text.RegularExpressions.Regex.Escape(ch) + "[ 　]*")

                End If

            Next i

            ' 末尾の任意のスペース文字を許すコードは不要なので、削る

            Return sb.ToString().Substring(0, sb.ToString().Length - "[ 　]*".Length)

        End Function

        ''' <summary>
        ''' Builds the character-class table. Every key in a group maps to the same class, so any
        ''' member matches all the others: 'ア', 'あ' and 'ｱ' each map to 'アあｱ'. BuildRegExPattern
        ''' places these values inside brackets, so characters that are special inside a class, such
        ''' as ']', '\', '^' and '-', are pre-escaped with a backslash. Dictionary.Add throws on a
        ''' repeated key, so a duplicate here makes the type initializer fail and leaves the class
        ''' unusable.
        ''' </summary>
        Private Shared Function InitializeRegExTable() As Dictionary(Of Char, String)

            Dim regExTable As Dictionary(Of Char, String) = New Dictionary(Of Char, String)

            ' Punctuation keys map to a class holding both their full-width and half-width forms.
            regExTable.Add("。", "。｡")
            regExTable.Add("「", "「｢")
            regExTable.Add("」", "」｣")
            regExTable.Add("、", "、､")
            regExTable.Add("・", "・･")
            regExTable.Add("ヲ", "ヲをｦ")
            regExTable.Add("ァ", "ァぁｧ")
            regExTable.Add("ィ", "ィぃｨ")
            regExTable.Add("ゥ", "ゥぅｩ")
            regExTable.Add("ェ", "ェぇｪ")
            regExTable.Add("ォ", "ォぉｫ")
            regExTable.Add("ャ", "ャゃｬ")
            regExTable.Add("ュ", "ュゅｭ")
            regExTable.Add("ョ", "ョょｮ")
            regExTable.Add("ッ", "ッっｯ")
            regExTable.Add("ー", "ーーｰ")
            regExTable.Add("ア", "アあｱ")
            regExTable.Add("イ", "イいｲ")
            regExTable.Add("ウ", "ウうｳ")
            regExTable.Add("エ", "エえｴ")
            regExTable.Add("オ", "オおｵ")
            regExTable.Add("カ", "カかｶ")
            regExTable.Add("キ", "キきｷ")
            regExTable.Add("ク", "クくｸ")
            regExTable.Add("ケ", "ケけｹ")
            regExTable.Add("コ", "コこｺ")
            regExTable.Add("サ", "サさｻ")
            regExTable.Add("シ", "シしｼ")
            regExTable.Add("ス", "スすｽ")
            regExTable.Add("セ", "セせｾ")
            regExTable.Add("ソ", "ソそｿ")
            regExTable.Add("タ", "タたﾀ")
            regExTable.Add("チ", "チちﾁ")
            regExTable.Add("ツ", "ツつﾂ")
            regExTable.Add("テ", "テてﾃ")
            regExTable.Add("ト", "トとﾄ")
            regExTable.Add("ナ", "ナなﾅ")
            regExTable.Add("ニ", "ニにﾆ")
            regExTable.Add("ヌ", "ヌぬﾇ")
            regExTable.Add("ネ", "ネねﾈ")
            regExTable.Add("ノ", "ノのﾉ")
            regExTable.Add("ハ", "ハはﾊ")
            regExTable.Add("ヒ", "ヒひﾋ")
            regExTable.Add("フ", "フふﾌ")
            regExTable.Add("ヘ", "ヘへﾍ")
            regExTable.Add("ホ", "ホほﾎ")
            regExTable.Add("マ", "マまﾏ")
            regExTable.Add("ミ", "ミみﾐ")
            regExTable.Add("ム", "ムむﾑ")
            regExTable.Add("メ", "メめﾒ")
            regExTable.Add("モ", "モもﾓ")
            regExTable.Add("ヤ", "ヤやﾔ")
            regExTable.Add("ユ", "ユゆﾕ")
            regExTable.Add("ヨ", "ヨよﾖ")
            regExTable.Add("ラ", "ラらﾗ")
            regExTable.Add("リ", "リりﾘ")
            regExTable.Add("ル", "ルるﾙ")
            regExTable.Add("レ", "レれﾚ")
            regExTable.Add("ロ", "ロろﾛ")
            regExTable.Add("ワ", "ワわﾜ")
            regExTable.Add("ン", "ンんﾝ")

            ' Hiragana keys reuse the katakana groups, so a lookup works whichever script the
            ' source uses.
            regExTable.Add("を", "ヲをｦ")
            regExTable.Add("ぁ", "ァぁｧ")
            regExTable.Add("ぃ", "ィぃｨ")
            regExTable.Add("ぅ", "ゥぅｩ")
            regExTable.Add("ぇ", "ェぇｪ")
            regExTable.Add("ぉ", "ォぉｫ")
            regExTable.Add("ゃ", "ャゃｬ")
            regExTable.Add("ゅ", "ュゅｭ")
            regExTable.Add("ょ", "ョょｮ")
            regExTable.Add("っ", "ッっｯ")
            regExTable.Add("あ", "アあｱ")
            regExTable.Add("い", "イいｲ")
            regExTable.Add("う", "ウうｳ")
            regExTable.Add("え", "エえｴ")
            regExTable.Add("お", "オおｵ")
            regExTable.Add("か", "カかｶ")
            regExTable.Add("き", "キきｷ")
            regExTable.Add("く", "クくｸ")
            regExTable.Add("け", "ケけｹ")
            regExTable.Add("こ", "コこｺ")
            regExTable.Add("さ", "サさｻ")
            regExTable.Add("し", "シしｼ")
            regExTable.Add("す", "スすｽ")
            regExTable.Add("せ", "セせｾ")
            regExTable.Add("そ", "ソそｿ")
            regExTable.Add("た", "タたﾀ")
            regExTable.Add("ち", "チちﾁ")
            regExTable.Add("つ", "ツつﾂ")
            regExTable.Add("て", "テてﾃ")
            regExTable.Add("と", "トとﾄ")
            regExTable.Add("な", "ナなﾅ")
            regExTable.Add("に", "ニにﾆ")
            regExTable.Add("ぬ", "ヌぬﾇ")
            regExTable.Add("ね", "ネねﾈ")
            regExTable.Add("の", "ノのﾉ")
            regExTable.Add("は", "ハはﾊ")
            regExTable.Add("ひ", "ヒひﾋ")
            regExTable.Add("ふ", "フふﾌ")
            regExTable.Add("へ", "ヘへﾍ")
            regExTable.Add("ほ", "ホほﾎ")
            regExTable.Add("ま", "マまﾏ")
            regExTable.Add("み", "ミみﾐ")
            regExTable.Add("む", "ムむﾑ")
            regExTable.Add("め", "メめﾒ")
            regExTable.Add("も", "モもﾓ")
            regExTable.Add("や", "ヤやﾔ")
            regExTable.Add("ゆ", "ユゆﾕ")
            regExTable.Add("よ", "ヨよﾖ")
            regExTable.Add("ら", "ラらﾗ")
            regExTable.Add("り", "リりﾘ")
            regExTable.Add("る", "ルるﾙ")
            regExTable.Add("れ", "レれﾚ")
            regExTable.Add("ろ", "ロろﾛ")
            regExTable.Add("わ", "ワわﾜ")
            regExTable.Add("ん", "ンんﾝ")

            ' Half-width katakana keys. When one of these is followed by ﾞ or ﾟ, the mark tables
            ' take priority in BuildRegExPattern.
            regExTable.Add("｡", "。｡")
            regExTable.Add("｢", "「｢")
            regExTable.Add("｣", "」｣")
            regExTable.Add("､", "、､")
            regExTable.Add("･", "・･")
            regExTable.Add("ｦ", "ヲをｦ")
            regExTable.Add("ｧ", "ァぁｧ")
            regExTable.Add("ｨ", "ィぃｨ")
            regExTable.Add("ｩ", "ゥぅｩ")
            regExTable.Add("ｪ", "ェぇｪ")
            regExTable.Add("ｫ", "ォぉｫ")
            regExTable.Add("ｬ", "ャゃｬ")
            regExTable.Add("ｭ", "ュゅｭ")
            regExTable.Add("ｮ", "ョょｮ")
            regExTable.Add("ｯ", "ッっｯ")
            regExTable.Add("ｰ", "ーーｰ")
            regExTable.Add("ｱ", "アあｱ")
            regExTable.Add("ｲ", "イいｲ")
            regExTable.Add("ｳ", "ウうｳ")
            regExTable.Add("ｴ", "エえｴ")
            regExTable.Add("ｵ", "オおｵ")
            regExTable.Add("ｶ", "カかｶ")
            regExTable.Add("ｷ", "キきｷ")
            regExTable.Add("ｸ", "クくｸ")
            regExTable.Add("ｹ", "ケけｹ")
            regExTable.Add("ｺ", "コこｺ")
            regExTable.Add("ｻ", "サさｻ")
            regExTable.Add("ｼ", "シしｼ")
            regExTable.Add("ｽ", "スすｽ")
            regExTable.Add("ｾ", "セせｾ")
            regExTable.Add("ｿ", "ソそｿ")
            regExTable.Add("ﾀ", "タたﾀ")
            regExTable.Add("ﾁ", "チちﾁ")
            regExTable.Add("ﾂ", "ツつﾂ")
            regExTable.Add("ﾃ", "テてﾃ")
            regExTable.Add("ﾄ", "トとﾄ")
            regExTable.Add("ﾅ", "ナなﾅ")
            regExTable.Add("ﾆ", "ニにﾆ")
            regExTable.Add("ﾇ", "ヌぬﾇ")
            regExTable.Add("ﾈ", "ネねﾈ")
            regExTable.Add("ﾉ", "ノのﾉ")
            regExTable.Add("ﾊ", "ハはﾊ")
            regExTable.Add("ﾋ", "ヒひﾋ")
            regExTable.Add("ﾌ", "フふﾌ")
            regExTable.Add("ﾍ", "ヘへﾍ")
            regExTable.Add("ﾎ", "ホほﾎ")
            regExTable.Add("ﾏ", "マまﾏ")
            regExTable.Add("ﾐ", "ミみﾐ")
            regExTable.Add("ﾑ", "ムむﾑ")
            regExTable.Add("ﾒ", "メめﾒ")
            regExTable.Add("ﾓ", "モもﾓ")
            regExTable.Add("ﾔ", "ヤやﾔ")
            regExTable.Add("ﾕ", "ユゆﾕ")
            regExTable.Add("ﾖ", "ヨよﾖ")
            regExTable.Add("ﾗ", "ラらﾗ")
            regExTable.Add("ﾘ", "リりﾘ")
            regExTable.Add("ﾙ", "ルるﾙ")
            regExTable.Add("ﾚ", "レれﾚ")
            regExTable.Add("ﾛ", "ロろﾛ")
            regExTable.Add("ﾜ", "ワわﾜ")
            regExTable.Add("ﾝ", "ンんﾝ")

            ' Voiced kana have no single half-width character, only a base followed by ﾞ. Their
            ' value is therefore a complete group such as '([がガ]|ｶﾞ)' instead of a class body, and
            ' the leading '(' is what BuildRegExPattern checks to avoid bracketing it again.
            regExTable.Add("が", "([がガ]|ｶﾞ)")
            regExTable.Add("ぎ", "([ぎギ]|ｷﾞ)")
            regExTable.Add("ぐ", "([ぐグ]|ｸﾞ)")
            regExTable.Add("げ", "([げゲ]|ｹﾞ)")
            regExTable.Add("ご", "([ごゴ]|ｺﾞ)")
            regExTable.Add("ざ", "([ざザ]|ｻﾞ)")
            regExTable.Add("じ", "([じジ]|ｼﾞ)")
            regExTable.Add("ず", "([ずズ]|ｽﾞ)")
            regExTable.Add("ぜ", "([ぜゼ]|ｾﾞ)")
            regExTable.Add("ぞ", "([ぞゾ]|ｿﾞ)")
            regExTable.Add("だ", "([だダ]|ﾀﾞ)")
            regExTable.Add("ぢ", "([ぢヂ]|ﾁﾞ)")
            regExTable.Add("づ", "([づヅ]|ﾂﾞ)")
            regExTable.Add("で", "([でデ]|ﾃﾞ)")
            regExTable.Add("ど", "([どド]|ﾄﾞ)")
            regExTable.Add("ば", "([ばバ]|ﾊﾞ)")
            regExTable.Add("び", "([びビ]|ﾋﾞ)")
            regExTable.Add("ぶ", "([ぶブ]|ﾌﾞ)")
            regExTable.Add("べ", "([べベ]|ﾍﾞ)")
            regExTable.Add("ぼ", "([ぼボ]|ﾎﾞ)")

            regExTable.Add("ガ", "([がガ]|ｶﾞ)")
            regExTable.Add("ギ", "([ぎギ]|ｷﾞ)")
            regExTable.Add("グ", "([ぐグ]|ｸﾞ)")
            regExTable.Add("ゲ", "([げゲ]|ｹﾞ)")
            regExTable.Add("ゴ", "([ごゴ]|ｺﾞ)")
            regExTable.Add("ザ", "([ざザ]|ｻﾞ)")
            regExTable.Add("ジ", "([じジ]|ｼﾞ)")
            regExTable.Add("ズ", "([ずズ]|ｽﾞ)")
            regExTable.Add("ゼ", "([ぜゼ]|ｾﾞ)")
            regExTable.Add("ゾ", "([ぞゾ]|ｿﾞ)")
            regExTable.Add("ダ", "([だダ]|ﾀﾞ)")
            regExTable.Add("ヂ", "([ぢヂ]|ﾁﾞ)")
            regExTable.Add("ヅ", "([づヅ]|ﾂﾞ)")
            regExTable.Add("デ", "([でデ]|ﾃﾞ)")
            regExTable.Add("ド", "([どド]|ﾄﾞ)")
            regExTable.Add("バ", "([ばバ]|ﾊﾞ)")
            regExTable.Add("ビ", "([びビ]|ﾋﾞ)")
            regExTable.Add("ブ", "([ぶブ]|ﾌﾞ)")
            regExTable.Add("ベ", "([べベ]|ﾍﾞ)")
            regExTable.Add("ボ", "([ぼボ]|ﾎﾞ)")

            ' Semi-voiced kana follow the same rule, using the half-width base followed by ﾟ as
            ' the second alternative.
            regExTable.Add("ぱ", "([ぱパ]|ﾊﾟ)")
            regExTable.Add("ぴ", "([ぴピ]|ﾋﾟ)")
            regExTable.Add("ぷ", "([ぷプ]|ﾌﾟ)")
            regExTable.Add("ぺ", "([ぺペ]|ﾍﾟ)")
            regExTable.Add("ぽ", "([ぽポ]|ﾎﾟ)")

            regExTable.Add("パ", "([ぱパ]|ﾊﾟ)")
            regExTable.Add("ピ", "([ぴピ]|ﾋﾟ)")
            regExTable.Add("プ", "([ぷプ]|ﾌﾟ)")
            regExTable.Add("ペ", "([ぺペ]|ﾍﾟ)")
            regExTable.Add("ポ", "([ぽポ]|ﾎﾟ)")

            ' Printable ASCII characters map to themselves plus their full-width form, and letters
            ' also to the other case. The resulting pattern is case- and width-insensitive without
            ' needing any RegexOptions.
            regExTable.Add("!", "\!！")
            regExTable.Add("""", "\u0022\uff02")
            regExTable.Add("#", "#＃")
            regExTable.Add("$", "$＄")
            regExTable.Add("%", "%％")
            regExTable.Add("&", "&＆")
            regExTable.Add("'", "'＇")
            regExTable.Add("(", "\(（")
            regExTable.Add(")", "\)）")
            regExTable.Add("*", "\*＊")
            regExTable.Add("+", "\+＋")
            regExTable.Add(",", ",，")
            regExTable.Add("-", "\-－")
            regExTable.Add(".", ".．")
            regExTable.Add("/", "/／")
            regExTable.Add("0", "0０")
            regExTable.Add("1", "1１")
            regExTable.Add("2", "2２")
            regExTable.Add("3", "3３")
            regExTable.Add("4", "4４")
            regExTable.Add("5", "5５")
            regExTable.Add("6", "6６")
            regExTable.Add("7", "7７")
            regExTable.Add("8", "8８")
            regExTable.Add("9", "9９")
            regExTable.Add(":", ":：")
            regExTable.Add(";", ";；")
            regExTable.Add("<", "<＜")
            regExTable.Add("=", "=＝")
            regExTable.Add(">", ">＞")
            regExTable.Add("?", "\?？")
            regExTable.Add("@", "@＠")
            regExTable.Add("A", "AaＡａ")
            regExTable.Add("B", "BbＢｂ")
            regExTable.Add("C", "CcＣｃ")
            regExTable.Add("D", "DdＤｄ")
            regExTable.Add("E", "EeＥｅ")
            regExTable.Add("F", "FfＦｆ")
            regExTable.Add("G", "GgＧｇ")
            regExTable.Add("H", "HhＨｈ")
            regExTable.Add("I", "IiＩｉ")
            regExTable.Add("J", "JjＪｊ")
            regExTable.Add("K", "KkＫｋ")
            regExTable.Add("L", "LlＬｌ")
            regExTable.Add("M", "MmＭｍ")
            regExTable.Add("N", "NnＮｎ")
            regExTable.Add("O", "OoＯｏ")
            regExTable.Add("P", "PpＰｐ")
            regExTable.Add("Q", "QqＱｑ")
            regExTable.Add("R", "RrＲｒ")
            regExTable.Add("S", "SsＳｓ")
            regExTable.Add("T", "TtＴｔ")
            regExTable.Add("U", "UuＵｕ")
            regExTable.Add("V", "VvＶｖ")
            regExTable.Add("W", "WwＷｗ")
            regExTable.Add("X", "XxＸｘ")
            regExTable.Add("Y", "YyＹｙ")
            regExTable.Add("Z", "ZzＺｚ")
            regExTable.Add("[", "\[［")
            regExTable.Add("\", "\\")
            regExTable.Add("]", "\]］")
            regExTable.Add("^", "\^＾")
            regExTable.Add("_", "_＿")
            regExTable.Add("`", "`｀")
            regExTable.Add("a", "AaＡａ")
            regExTable.Add("b", "BbＢｂ")
            regExTable.Add("c", "CcＣｃ")
            regExTable.Add("d", "DdＤｄ")
            regExTable.Add("e", "EeＥｅ")
            regExTable.Add("f", "FfＦｆ")
            regExTable.Add("g", "GgＧｇ")
            regExTable.Add("h", "HhＨｈ")
            regExTable.Add("i", "IiＩｉ")
            regExTable.Add("j", "JjＪｊ")
            regExTable.Add("k", "KkＫｋ")
            regExTable.Add("l", "LlＬｌ")
            regExTable.Add("m", "MmＭｍ")
            regExTable.Add("n", "NnＮｎ")
            regExTable.Add("o", "OoＯｏ")
            regExTable.Add("p", "PpＰｐ")
            regExTable.Add("q", "QqＱｑ")
            regExTable.Add("r", "RrＲｒ")
            regExTable.Add("s", "SsＳｓ")
            regExTable.Add("t", "TtＴｔ")
            regExTable.Add("u", "UuＵｕ")
            regExTable.Add("v", "VvＶｖ")
            regExTable.Add("w", "WwＷｗ")
            regExTable.Add("x", "XxＸｘ")
            regExTable.Add("y", "YyＹｙ")
            regExTable.Add("z", "ZzＺｚ")
            regExTable.Add("{", "\{｛")
            regExTable.Add("|", "\|｜")
            regExTable.Add("}", "\}｝")
            regExTable.Add("~", "~～")

            ' Full-width keys mirror the ASCII block above and share its values, so a full-width
            ' source character expands to the same class as its ASCII counterpart.
            regExTable.Add("！", "\!！")
            ' The full-width double quote key is given through ChrW rather than as a literal, and
            ' it shares the quote entry's value.
            regExTable.Add(ChrW(&HFF02), "\u0022\uff02")
            regExTable.Add("＃", "#＃")
            regExTable.Add("＄", "$＄")
            regExTable.Add("％", "%％")
            regExTable.Add("＆", "&＆")
            regExTable.Add("＇", "'＇")
            regExTable.Add("（", "\(（")
            regExTable.Add("）", "\)）")
            regExTable.Add("＊", "\*＊")
            regExTable.Add("＋", "\+＋")
            regExTable.Add("，", ",，")
            regExTable.Add("－", "\-－")
            regExTable.Add("．", "\.．")
            regExTable.Add("／", "/／")
            regExTable.Add("０", "0０")
            regExTable.Add("１", "1１")
            regExTable.Add("２", "2２")
            regExTable.Add("３", "3３")
            regExTable.Add("４", "4４")
            regExTable.Add("５", "5５")
            regExTable.Add("６", "6６")
            regExTable.Add("７", "7７")
            regExTable.Add("８", "8８")
            regExTable.Add("９", "9９")
            regExTable.Add("：", ":：")
            regExTable.Add("；", ";；")
            regExTable.Add("＜", "<＜")
            regExTable.Add("＝", "=＝")
            regExTable.Add("＞", ">＞")
            regExTable.Add("？", "\?？")
            regExTable.Add("＠", "@＠")
            regExTable.Add("Ａ", "AaＡａ")
            regExTable.Add("Ｂ", "BbＢｂ")
            regExTable.Add("Ｃ", "CcＣｃ")
            regExTable.Add("Ｄ", "DdＤｄ")
            regExTable.Add("Ｅ", "EeＥｅ")
            regExTable.Add("Ｆ", "FfＦｆ")
            regExTable.Add("Ｇ", "GgＧｇ")
            regExTable.Add("Ｈ", "HhＨｈ")
            regExTable.Add("Ｉ", "IiＩｉ")
            regExTable.Add("Ｊ", "JjＪｊ")
            regExTable.Add("Ｋ", "KkＫｋ")
            regExTable.Add("Ｌ", "LlＬｌ")
            regExTable.Add("Ｍ", "MmＭｍ")
            regExTable.Add("Ｎ", "NnＮｎ")
            regExTable.Add("Ｏ", "OoＯｏ")
            regExTable.Add("Ｐ", "PpＰｐ")
            regExTable.Add("Ｑ", "QqＱｑ")
            regExTable.Add("Ｒ", "RrＲｒ")
            regExTable.Add("Ｓ", "SsＳｓ")
            regExTable.Add("Ｔ", "TtＴｔ")
            regExTable.Add("Ｕ", "UuＵｕ")
            regExTable.Add("Ｖ", "VvＶｖ")
            regExTable.Add("Ｗ", "WwＷｗ")
            regExTable.Add("Ｘ", "XxＸｘ")
            regExTable.Add("Ｙ", "YyＹｙ")
            regExTable.Add("Ｚ", "ZzＺｚ")
            regExTable.Add("［", "\[［")
            regExTable.Add("］", "\]］")
            regExTable.Add("＾", "\^＾")
            regExTable.Add("＿", "_＿")
            regExTable.Add("｀", "`｀")
            regExTable.Add("ａ", "AaＡａ")
            regExTable.Add("ｂ", "BbＢｂ")
            regExTable.Add("ｃ", "CcＣｃ")
            regExTable.Add("ｄ", "DdＤｄ")
            regExTable.Add("ｅ", "EeＥｅ")
            regExTable.Add("ｆ", "FfＦｆ")
            regExTable.Add("ｇ", "GgＧｇ")
            regExTable.Add("ｈ", "HhＨｈ")
            regExTable.Add("ｉ", "IiＩｉ")
            regExTable.Add("ｊ", "JjＪｊ")
            regExTable.Add("ｋ", "KkＫｋ")
            regExTable.Add("ｌ", "LlＬｌ")
            regExTable.Add("ｍ", "MmＭｍ")
            regExTable.Add("ｎ", "NnＮｎ")
            regExTable.Add("ｏ", "OoＯｏ")
            regExTable.Add("ｐ", "PpＰｐ")
            regExTable.Add("ｑ", "QqＱｑ")
            regExTable.Add("ｒ", "RrＲｒ")
            regExTable.Add("ｓ", "SsＳｓ")
            regExTable.Add("ｔ", "TtＴｔ")
            regExTable.Add("ｕ", "UuＵｕ")
            regExTable.Add("ｖ", "VvＶｖ")
            regExTable.Add("ｗ", "WwＷｗ")
            regExTable.Add("ｘ", "XxＸｘ")
            regExTable.Add("ｙ", "YyＹｙ")
            regExTable.Add("ｚ", "ZzＺｚ")
            regExTable.Add("｛", "\{｛")
            regExTable.Add("｜", "\|｜")
            regExTable.Add("｝", "\}｝")
            regExTable.Add("～", "~～")

            Return regExTable

        End Function

        ''' <summary>
        ''' Keys are the half-width bases that can take ﾞ. BuildRegExPattern consults this table
        ''' only when the next character is ﾞ. Each value equals the RegExTable entry of the
        ''' matching voiced kana, so ガ, が and ｶﾞ in a source all produce the same unit.
        ''' </summary>
        Private Shared Function InitializeVoicedSoundMarkRegExTable() As Dictionary(Of Char, String)

            Dim regExTable As Dictionary(Of Char, String) = New Dictionary(Of Char, String)

            regExTable.Add("ｶ", "([がガ]|ｶﾞ)")
            regExTable.Add("ｷ", "([ぎギ]|ｷﾞ)")
            regExTable.Add("ｸ", "([ぐグ]|ｸﾞ)")
            regExTable.Add("ｹ", "([げゲ]|ｹﾞ)")
            regExTable.Add("ｺ", "([ごゴ]|ｺﾞ)")
            regExTable.Add("ｻ", "([ざザ]|ｻﾞ)")
            regExTable.Add("ｼ", "([じジ]|ｼﾞ)")
            regExTable.Add("ｽ", "([ずズ]|ｽﾞ)")
            regExTable.Add("ｾ", "([ぜゼ]|ｾﾞ)")
            regExTable.Add("ｿ", "([ぞゾ]|ｿﾞ)")
            regExTable.Add("ﾀ", "([だダ]|ﾀﾞ)")
            regExTable.Add("ﾁ", "([ぢヂ]|ﾁﾞ)")
            regExTable.Add("ﾂ", "([づヅ]|ﾂﾞ)")
            regExTable.Add("ﾃ", "([でデ]|ﾃﾞ)")
            regExTable.Add("ﾄ", "([どド]|ﾄﾞ)")
            regExTable.Add("ﾊ", "([ばバ]|ﾊﾞ)")
            regExTable.Add("ﾋ", "([びビ]|ﾋﾞ)")
            regExTable.Add("ﾌ", "([ぶブ]|ﾌﾞ)")
            regExTable.Add("ﾍ", "([べベ]|ﾍﾞ)")
            regExTable.Add("ﾎ", "([ぼボ]|ﾎﾞ)")

            Return regExTable

        End Function

        ''' <summary>
        ''' Same as the voiced table, but for ﾟ after the five half-width ﾊ-row bases. Each value
        ''' equals the RegExTable entry for the corresponding semi-voiced kana.
        ''' </summary>
        Private Shared Function InitializeSemiVoicedSoundMarkRegExTable() As Dictionary(Of Char, String)

            Dim regExTable As Dictionary(Of Char, String) = New Dictionary(Of Char, String)

            regExTable.Add("ﾊ", "([ぱパ]|ﾊﾟ)")
            regExTable.Add("ﾋ", "([ぴピ]|ﾋﾟ)")
            regExTable.Add("ﾌ", "([ぷプ]|ﾌﾟ)")
            regExTable.Add("ﾍ", "([ぺペ]|ﾍﾟ)")
            regExTable.Add("ﾎ", "([ぽポ]|ﾎﾟ)")

            Return regExTable

        End Function

    End Class

End Namespace
