/*
 * Splits a source string into tokens: brackets, line breaks, runs of other text, and an end
 * marker. The constructor scans the whole string up front through the nested CharacterStream and
 * stores every token in a linked list whose head is a null placeholder. Callers then walk that
 * list with Next and read Current and Peek. Next must be called once before Current holds a real
 * token.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Alsario.NamaAlert.Model
{
    internal class Token
    {
        public Token( string Value , TokenType Type )
        {
            this.Value = Value;
            this.Type = Type;
        }

        public string Value { get; private set; }
        public TokenType Type { get; private set; }
    }

    internal class Lexer
    {
        public Lexer( string Source )
        {
            // CharacterStream turns a null source into an empty character array, so a null source
            // lexes like an empty string, into a single EOF token.
            str = new CharacterStream( Source );
            TokenList = new LinkedList<Token>();
            BuildList();

            Current_ = TokenList.First;
        }

        private void BuildList()
        {
            // The null head node gives the cursor a position before the first token, so the first
            // Next call lands on the first real token.
            TokenList.AddLast( (Token)null );

            Token tmp;
            while ( ( tmp = GetToken() ) != null )
            {
                TokenList.AddLast( tmp );
            }
        }

        /// <summary>
        /// トークンの整形
        /// </summary>
        private Token GetToken()
        {
            while ( str.Next() != false )
            {
                //  指定文字列の場合は
                char c = str.Value;
                // Each call consumes one character and returns one token. Any character other than
                // a bracket, CR, LF or NUL starts a String token that GetString extends. For
                // "a[b]" this yields String a, LeftBracket, String b, RightBracket, then EOF.
                if ( c == ']' )
                {
                    //  配列ブラケットの右カッコ
                    return new Token( c.ToString() , TokenType.RightBracket );
                }
                else if ( c == '[' )
                {
                    //  配列ブラケットの左カッコ
                    return new Token( c.ToString() , TokenType.LeftBracket );
                }
                else if ( c == '\r' )
                {
                    // 改行コードの解釈
                    if ( str.Peek() == '\n' )
                    {
                        // CRLF
                        str.Next();
                        // A CR followed by an LF is merged into one LineBreak token by consuming
                        // the LF here. A lone CR or a lone LF becomes a LineBreak token of its
                        // own.
                        return new Token( "\r\n" , TokenType.LineBreak );
                    }
                    else
                    {
                        //  CR
                        return new Token( c.ToString() , TokenType.LineBreak );
                    }
                }
                else if ( c == '\n' )
                {
                    // LF
                    return new Token( c.ToString() , TokenType.LineBreak );
                }
                else if ( c == '\0' )
                {
                    //  EOF
                    return new Token( null , TokenType.EOF );
                }
                else
                {
                    //  文字列
                    return new Token( GetString() , TokenType.String );
                }
            }

            // Reached once the stream has moved past the end, after it has already produced its
            // EOF token; the null result stops the loop in BuildList.
            return null;
        }
        private string GetString()
        {
            StringBuilder sb = new StringBuilder();

            while ( true )
            {
                // The current character is appended before the check. The loop stops while the
                // terminator is still the next unread character, which leaves it for the next
                // GetToken call. For "ab]" this returns "ab" with the stream positioned on 'b'.
                sb.Append( str.Value );
                
                //  解釈が終了する場合
                if ( str.Peek() == ']' || str.Peek() == '[' || str.Peek() == '\0' || str.Peek() == '\r' || str.Peek() == '\n' )
                {
                    break;
                }

                str.Next();
            }

            return sb.ToString();
        }
                
        public Token Current { get { return Current_.Value; } }
        /// <summary>
        /// Valid only while a node follows the cursor; on the last node Current_.Next is null.
        /// </summary>
        public Token Peek { get { return Current_.Next.Value; } }
        public bool Next()
        {
            // At the last node there is nothing to move to, so the cursor stays where it is and
            // false is returned.
            if ( Current_.Next == null )
            {
                return false;
            }

            // Moving onto an EOF token still advances the cursor but returns false, so a loop such
            // as while (Next()) handles only the tokens before EOF.
            if ( Current_.Next.Value.Type != TokenType.EOF )
            {
                Current_ = Current_.Next;
                return true;
            }
            else
            {
                Current_ = Current_.Next;
                return false;
            }
        }

        private class CharacterStream
        {
            private char[] Source;
            private int CurrentIndex;
            
            public CharacterStream(string Source)
            {
                if(Source!=null)
                {
                    this.Source = Source.ToCharArray();
                }
                else
                {
                    this.Source="".ToCharArray();
                }
                // Starting at -1 means the first call to Next moves to index 0.
                CurrentIndex=-1;
            }

            public bool Next()
            {
                // The index may reach Source.Length once, where Value reads as '\0'; that is how
                // GetToken produces the final EOF token. Any further call clamps the index back to
                // Length and returns false. For "ab", the first three calls return true (indices
                // 0, 1, 2) and the fourth returns false.
                if((CurrentIndex=CurrentIndex+1)>Source.Length)
                {
                    CurrentIndex=Source.Length ;
                    return false;
                }

                return true;
            }
            public char Value 
            {
                get
                {
                    if(CurrentIndex < Source.Length)
                    {
                        return Source[CurrentIndex];
                    }
                    return '\0' ;
                }
            }
            public char Peek()
            {
                int PeekIndex = CurrentIndex + 1;
                if(PeekIndex<Source.Length)
                {
                    return Source[PeekIndex];
                }
                return '\0';
            }
        }

        private CharacterStream str;
        private LinkedList<Token> TokenList;
        private LinkedListNode<Token> Current_;
    }
}
