// Stand-in for the formula-token base of ComponentOne C1.Excel (C1.Excel.Tokens.TokenBase, TokenType),
// only what stubs/C1.Excel/Tokens/AreaErr3dToken.cs builds on.
namespace C1.Excel.Tokens
{
    /// <summary>Kinds of formula tokens; the values are the Excel (BIFF8) token codes.</summary>
    public enum TokenType
    {
        /// <summary>Three-dimensional area reference to an invalid area (ptgAreaErr3d).</summary>
        AreaErr3d = 0x3D
    }

    /// <summary>One token of a cell formula, belonging to a book.</summary>
    public abstract class TokenBase
    {
        protected TokenBase(C1XLBook book) : this(book, string.Empty) { }

        protected TokenBase(C1XLBook book, string text)
        {
            Book = book;
            Text = text;
        }

        public C1XLBook Book { get; }

        /// <summary>The formula text the token was read from.</summary>
        public string Text { get; }

        public abstract TokenType TokenKind { get; }
    }
}
