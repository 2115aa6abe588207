// Stand-in for the browser's HTML window interfaces IHTMLWindow2 and HTMLWindow2 (mshtml.dll,
// Internet Explorer): what 030 casts a script's window object to, and the one member it reads.
// Nothing here implements them: a page's window exists only inside the browser.
namespace mshtml
{
    public interface IHTMLWindow2
    {
        object document { get; }
    }

    public interface HTMLWindow2 : IHTMLWindow2
    {
    }
}
