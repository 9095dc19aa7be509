// Stand-in for the International Pack's Japanese kana converter
// (Microsoft.International.Converters.KanaConverter), which no registry serves: the two
// conversions that 011's NamaAlert search calls, built on the framework's string normalization.
using System.Text;

namespace Microsoft.International.Converters
{
    public static class KanaConverter
    {
        /// <summary>Widens halfwidth katakana and their marks, joining voiced marks: "ｶﾞｯｺｳ" gives "ガッコウ". Other characters stay.</summary>
        public static string HalfwidthKatakanaToKatakana(string src)
        {
            var result = new StringBuilder(src.Length);
            int start = 0;
            while (start < src.Length)
            {
                int end = start;
                bool halfwidth = IsHalfwidthKatakana(src[start]);
                while (end < src.Length && IsHalfwidthKatakana(src[end]) == halfwidth)
                    end++;
                string run = src.Substring(start, end - start);
                result.Append(halfwidth ? run.Normalize(NormalizationForm.FormKC) : run);
                start = end;
            }
            return result.ToString();
        }

        /// <summary>Turns katakana into hiragana: "カタカナ" gives "かたかな". Katakana without a hiragana form (ヷ to ヺ) stay.</summary>
        public static string KatakanaToHiragana(string src)
        {
            var result = new StringBuilder(src.Length);
            foreach (char c in src)
                result.Append((c >= 'ァ' && c <= 'ヶ') || c == 'ヽ' || c == 'ヾ' ? (char)(c - 0x60) : c);
            return result.ToString();
        }

        private static bool IsHalfwidthKatakana(char c)
        {
            return c >= '\uFF61' && c <= '\uFF9F';
        }
    }
}
