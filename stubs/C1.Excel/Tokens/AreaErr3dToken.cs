/*
 * Stub token that reports the AreaErr3d kind and prints fixed text.
 */
using C1.Excel.Tokens;

internal class AreaErr3dToken : TokenBase
{
    public AreaErr3dToken(C1.Excel.C1XLBook book) : base(book)
    {
    }

    public AreaErr3dToken(C1.Excel.C1XLBook book, string text) : base(book, text)
    {
    }

    public override TokenType TokenKind
    {
        get
        {
            return TokenType.AreaErr3d;
        }
    }

    public override string ToString()
    {
        return "\udff8";
    }
}
