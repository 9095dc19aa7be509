using System;
using System.Linq;
using System.Text;

namespace Alsario.NamaAlert.Model{
    /// <summary>
    /// ソースを解析し、要素にわける。
    /// </summary>
    internal class Parser{

        //*Fields
        
        
        //Lexer
        //字句解析機構
        private Lexer lex;
        
        /// <summary>
        /// コンストラクタ
        /// </summary>
        /// <param name="lex"></param>
        /// <remarks>LexがNullのとき、NullのLexを構成します｡</remarks>
        public Parser(Lexer lex){
            //need null lexer
            if (lex == null)
            {
                //レキサがない場合
                //empty lex
                this.lex = new Lexer(null);
            }
            else
            {
                //レキサがある場合
                this.lex = lex;
            }

            //move next
            this.lex.Next();
        }


        /// <summary>
        /// エレメントを取得します
        /// </summary>
        /// <returns>パーサが認識しているエレメント</returns>
        public ParseElement GetElement()
        {
            //ret string
            string ret = null;            

            // The lexer is always positioned on the token to consume next; each branch leaves it
            // on the first token after what it returned.
            switch (lex.Current.Type)
            {
                // End of source does not advance, so repeated calls keep returning the end
                // element.
                case TokenType.EOF:
                    //ソース終了
                    return new ParseElement(null,ParseElementType.EOF);

                case TokenType.LineBreak:
                    //行終了
                    ret = lex.Current.Value;
                    lex.Next();
                    //行終了を返す
                    return new ParseElement(ret,ParseElementType.LineBreak);

                // A left bracket starts a tag attempt; when it does not close the text is returned
                // as irregular.
                case TokenType.LeftBracket:
                    //文字列型であったら、タグの解析を試みる
                    return GetTag();
                case TokenType.String:
                    ret = lex.Current.Value;
                    lex.Next();
                    //文例として返す
                    return new ParseElement(ret, ParseElementType.Sentence);


                // Anything else, such as a stray right bracket, swallows the rest of the line as
                // one irregular element.
                default:
                    //タグ以外の文字列である場合
                    //行終了までを一括で返す
                    return new ParseElement(GetAll(),ParseElementType.Irregular);
            }
        }

        /// <summary>
        /// タグ以外のものを返す
        /// </summary>
        /// <returns></returns>
        /// <remarks>
        /// "["から始まり"]"で終わらないカッコ文字列か、文例以外のワードの場合
        /// EOFまたは行終了まで
        /// </remarks>
        private string GetAll()
        {
            //string build
            StringBuilder str = new StringBuilder();
            
            //get first token value; on a line break (a bracket ending the line) the text is
            //empty and the line break is left for the next call
            if (lex.Current.Type == TokenType.LineBreak) return str.ToString();
            str.Append(lex.Current.Value);

            //has next
            while(lex.Next()){
                //is LineBreak
                if (lex.Current.Type == TokenType.LineBreak)
                {
                    // The line break itself is not consumed, so the next call returns it as its
                    // own element.
                    break;
                }

                str.Append(lex.Current.Value);
            }

            //return value
            return str.ToString();
        }


        /// <summary>
        /// タグ文字列を返す
        /// </summary>
        /// <returns></returns>
        private ParseElement GetTag()
        {
            //nextに移動
            lex.Next();

            // Only "[" String "]" forms a tag; a string whose next token is not "]" makes the rest
            // of the line irregular.
            switch(lex.Current.Type){
                case TokenType.String:
                    //the type is String check next
                    if (lex.Peek.Type == TokenType.RightBracket)
                    {
                        //is right brackets
                        string value = lex.Current.Value;
                        // Two steps: past the tag text, then past the right bracket.
                        lex.Next(); //move tag
                        lex.Next(); //move right bracket
                        return new ParseElement(value, ParseElementType.Tag);
                    }
                    else
                    {
                        //right bracketがない
                        //irregula charactor
                        return new ParseElement(GetAll(), ParseElementType.Irregular);
                    }
                // "[]" yields a tag with an empty value; callers filter out blank tags.
                case TokenType.RightBracket:
                    //keyが空
                    lex.Next();
                    return new ParseElement("",ParseElementType.Tag);
                default:
                    //not string
                    return new ParseElement(GetAll(), ParseElementType.Irregular);
            }//switch
        }
    }
}
