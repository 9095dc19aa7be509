/*
 * Turns the lexer's tokens into parse elements: line breaks, sentences, bracketed tags and
 * irregular runs. The constructor advances the lexer once so that Current holds the first token.
 * Each GetElement call then consumes one element's tokens and leaves Current on the start of the
 * next element. A bracketed string counts as a tag only when its closing bracket matches the
 * opening style; any other shape is gathered as irregular text.
 */
using System;
using System.Linq;
using System.Text;

namespace Alsario.NamaAlert.Engine.TagService
{
    /// <summary>
    /// テキストパーサー
    /// </summary>
    class Parser
    {
        private Lexer lex;

        /// <summary>
        /// テキストパーサー
        /// </summary>
        /// <param name="lex">レキサー</param>
        public Parser(Lexer lex)
        {
            if (lex == null)
            {
                // With no lexer given, a Lexer built from null is used, so GetElement still has a
                // token source.
                this.lex = new Lexer(null);
            }
            else
            {
                this.lex = lex;
            }
            this.lex.Next();//初期化
        }

        /// <summary>
        /// 解析された構成要素を取得します
        /// </summary>
        /// <returns>解析された構成要素</returns>
        public ParseElement GetElement()
        {
            String s = null;

            switch (lex.Current.Type)
            {
                // EOF does not advance the lexer, so further calls keep returning EOF elements
                // while Current stays EOF.
                case TokenType.EOF:
                    return new ParseElement(null, ParseElementType.EOF);

                case TokenType.LineBreak:
                    s = lex.Current.Value;
                    lex.Next();
                    return new ParseElement(s, ParseElementType.LineBreak);

                case TokenType.LeftBracket:
                    return GetTag();

                case TokenType.String:
                    s = lex.Current.Value;
                    lex.Next();
                    return new ParseElement(s, ParseElementType.Sentence);

                default:
                    return new ParseElement(GetAll(), ParseElementType.Irregular);
            }
        }

        private String GetAll()
        {
            StringBuilder sb = new StringBuilder();
            // Starts with the current token so the offending text is kept, then stops before a
            // LineBreak token without consuming it; on a LineBreak (a bracket ending the line)
            // it gives an empty text at once.
            if (lex.Current.Type == TokenType.LineBreak) return sb.ToString();
            sb.Append(lex.Current.Value);
            while (lex.Next())
            {
                if (lex.Current.Type == TokenType.LineBreak) break;
                else sb.Append(lex.Current.Value);
            }
            return sb.ToString();
        }

        private ParseElement GetTag()
        {
            String RB;
            // "[" is closed by "]"; any other left bracket is closed by "】".
            if (lex.Current.Value == "[")
            {
                RB = "]";
            }
            else
            {
                RB = "】";
            }
            lex.Next();
            switch (lex.Current.Type)
            {
                case TokenType.String:
                    // Peek checks the next token without consuming it; "[abc]" gives tag "abc"
                    // after two Next calls, while "[abc】" becomes irregular.
                    if (lex.Peek.Type == TokenType.RightBracket && lex.Peek.Value == RB)
                    {
                        String s = lex.Current.Value;
                        lex.Next();
                        lex.Next();
                        return new ParseElement(s, ParseElementType.Tag);
                    }
                    else
                    {
                        return new ParseElement(GetAll(), ParseElementType.Irregular);
                    }

                // "[]" yields a tag with an empty value; the closing bracket's style is not
                // compared here.
                case TokenType.RightBracket:
                    lex.Next();
                    return new ParseElement("", ParseElementType.Tag);

                default:
                    return new ParseElement(GetAll(), ParseElementType.Irregular);
            }
        }
    }
}
