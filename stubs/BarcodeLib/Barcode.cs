// Stand-in for the BarcodeLib barcode library: only the members that Lettore2016 and Proscan call.
// It encodes Code 128 (code set B) for real and gives the modules as '0'/'1' characters.
using System;
using System.Text;

namespace BarcodeLib
{
    /// <summary>
    /// Symbologies. The callers use Code 128 only, and Proscan names it by its number, 28.
    /// </summary>
    public enum TYPE
    {
        CODE128 = 28
    }

    public enum AlignmentPositions
    {
        LEFT,
        CENTER,
        RIGHT
    }

    public class Barcode
    {
        /// <summary>
        /// Bar and space widths of the Code 128 symbols 0 to 106, bar first. Each symbol spans 11
        /// modules in three bars and three spaces; the stop symbol (106) adds a closing 2-module
        /// bar, 13 modules in all.
        /// </summary>
        private static readonly string[] Widths =
        {
            "212222", "222122", "222221", "121223", "121322", "131222", "122213", "122312", "132212", "221213",
            "221312", "231212", "112232", "122132", "122231", "113222", "123122", "123221", "223211", "221132",
            "221231", "213212", "223112", "312131", "311222", "321122", "321221", "312212", "322112", "322211",
            "212123", "212321", "232121", "111323", "131123", "131321", "112313", "132113", "132311", "211313",
            "231113", "231311", "112133", "112331", "132131", "113123", "113321", "133121", "313121", "211331",
            "231131", "213113", "213311", "213131", "311123", "311321", "331121", "312113", "312311", "332111",
            "314111", "221411", "431111", "111224", "111422", "121124", "121421", "141122", "141221", "112214",
            "112412", "122114", "122411", "142112", "142211", "241211", "221114", "413111", "241112", "134111",
            "111242", "121142", "121241", "114212", "124112", "124211", "411212", "421112", "421211", "212141",
            "214121", "412121", "111143", "111341", "131141", "114113", "114311", "411113", "411311", "113141",
            "114131", "311141", "411131", "211412", "211214", "211232", "2331112"
        };

        private const int StartB = 104;
        private const int Stop = 106;

        /// <summary>
        /// The modules of the last encoded symbol, one character per module: '1' bar, '0' space.
        /// </summary>
        public string EncodedValue { get; private set; } = "";

        /// <summary>
        /// Encodes text as start B, one symbol per character (value = character code - 32, codes 32-127),
        /// the check symbol and stop. The check is the start value plus each data value times its
        /// position (1-based), modulo 103. Other characters or another type throw.
        /// </summary>
        public void Encode(TYPE type, string text)
        {
            if (type != TYPE.CODE128)
            {
                throw new NotSupportedException("Unsupported barcode type: " + (int)type);
            }

            var modules = new StringBuilder(Modules(StartB));
            int check = StartB;
            for (int i = 0; i < text.Length; i++)
            {
                char c = text[i];
                if (c < 32 || c > 127)
                {
                    throw new ArgumentException("Character not in Code 128 set B: " + (int)c);
                }
                modules.Append(Modules(c - 32));
                check += (c - 32) * (i + 1);
            }
            modules.Append(Modules(check % 103));
            modules.Append(Modules(Stop));
            this.EncodedValue = modules.ToString();
        }

        private static string Modules(int value)
        {
            var modules = new StringBuilder();
            string widths = Widths[value];
            for (int i = 0; i < widths.Length; i++)
            {
                modules.Append(i % 2 == 0 ? '1' : '0', widths[i] - '0');
            }
            return modules.ToString();
        }
    }
}
