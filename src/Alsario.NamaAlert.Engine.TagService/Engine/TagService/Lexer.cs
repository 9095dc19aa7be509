/*
 * Splits text into tokens of four kinds: left brackets, right brackets, line breaks and runs of
 * other text. ASCII brackets and their full-width forms count the same. The constructor tokenizes
 * the whole source at once into a linked list that starts with a null token and ends with one EOF
 * token. Callers then step through it with Next, Current and Peek. For example, "[a]" becomes
 * null, LeftBracket "[", String "a", RightBracket "]", EOF.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace Alsario.NamaAlert.Engine.TagService
{
	class Token
	{
		public Token(string Value, TokenType Type)
		{
			this.Value = Value;
			this.Type = Type;
		}

		public string Value
		{
			get;
			private set;
		}

		public TokenType Type
		{
			get;
			private set;
		}
	}

	class Lexer
	{
		CharacterStream str;
		LinkedList<Token> TokenList;
		LinkedListNode<Token> Current_;

		public Lexer(string Source)
		{
			this.str = new CharacterStream(Source);
			TokenList = new LinkedList<Token>();
			// The list must be complete before Current_ is set, because Current_ starts on its
			// first node.
			BuildList();
			Current_ = TokenList.First;
		}

		void BuildList()
		{
			// Leading null sentinel: Current returns null until the first Next, which then lands
			// on the first real token.
			TokenList.AddLast((Token)null);

			Token tmp;
			while ((tmp = GetToken()) != null)
			{
				TokenList.AddLast(tmp);
			}
		}

		/// <summary>
		/// Reads one token, or returns null once the stream has passed its end. The stream reports
		/// one extra position past the last character with Value '\0', which yields the single EOF
		/// token. The call after that returns null.
		/// </summary>
		Token GetToken()
		{
			while (str.Next())
			{
				char value = str.Value;

				if (value == '】' || value == ']')
				{
					return new Token(value.ToString(), TokenType.RightBracket);
				}

				if (value == '【' || value == '[')
				{
					return new Token(value.ToString(), TokenType.LeftBracket);
				}

				if (value == '\r')
				{
					// A "\r\n" pair is consumed as one LineBreak token; a lone '\r' is a token of
					// its own.
					if (str.Peek() == '\n')
					{
						str.Next();
						return new Token("\r\n", TokenType.LineBreak);
					}
					else
					{
						return new Token(value.ToString(), TokenType.LineBreak);
					}
				}

				if (value == '\n')
				{
					return new Token(value.ToString(), TokenType.LineBreak);
				}

				if (value == '\0')
				{
					return new Token(null, TokenType.EOF);
				}

				return new Token(GetString(), TokenType.String);
			}
			return null;
		}

		/// <summary>
		/// Starts at the current character and keeps extending the text while the next character is
		/// not a bracket, a line break or '\0'. The stream stays on the last character taken, so
		/// GetToken's next Next moves to the delimiter.
		/// </summary>
		string GetString()
		{
			StringBuilder sb = new StringBuilder();

			while(true)
			{
				sb.Append(str.Value);

				if (str.Peek() == '】' || str.Peek() == '【' || str.Peek() == '[' || str.Peek() == ']' || str.Peek() == '\0' || str.Peek() == '\r' || str.Peek() == '\n')
				{
					break;
				}
				str.Next();
			}
			return sb.ToString();
		}

		public Token Current
		{
			get
			{
				return Current_.Value;
			}
		}

		public Token Peek
		{
			get
			{
				return Current_.Next.Value;
			}
		}

		/// <summary>
		/// Moves forward and returns false when the move lands on EOF. The cursor still moves, so
		/// Current is then the EOF token.
		/// </summary>
		public bool Next()
		{
			if (Current_.Next == null)
			{
				return false;
			}

			if (Current_.Next.Value.Type != TokenType.EOF)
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

		/// <summary>
		/// Walks a char array with a cursor that starts at -1, so the first Next reaches index 0.
		/// </summary>
		class CharacterStream
		{
			char[] Source;

			int CurrentIndex;

			public CharacterStream(string Source)
			{
				if (Source != null)
				{
					this.Source = Source.ToCharArray();
				}
				else
				{
					this.Source = "".ToCharArray();
				}
				CurrentIndex = -1;
			}

			public bool Next()
			{
				// The cursor is allowed to equal Source.Length once, which is the EOF position.
				// Past that it is pinned at Length and Next returns false.
				if (++CurrentIndex > Source.Length)
				{
					CurrentIndex = Source.Length;
					return false;
				}
				return true;
			}

			public char Value
			{
				get
				{
					if (CurrentIndex < Source.Length)
					{
						return Source[CurrentIndex];
					}
					return '\0';
				}
			}

			public char Peek()
			{
				int peek = CurrentIndex + 1;
				if (peek < Source.Length)
				{
					return Source[peek];
				}
				return '\0';
			}
		}
	}
}
