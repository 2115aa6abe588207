// Stand-in for MSXML's request interfaces IXMLHTTPRequest and XMLHTTP40 (msxml6.dll): the members
// that 030's XmlHttpRequest wrappers and its own MSXML2.XMLHTTP60Class (030_ArasClient/src/MSXML2)
// implement and call. XMLHTTP40 is an interface because XMLHTTP60Class, a COM import, derives from it.
namespace MSXML2
{
    public interface IXMLHTTPRequest
    {
        void open(string bstrMethod, string bstrUrl, object varAsync, object bstrUser, object bstrPassword);
        void setRequestHeader(string bstrHeader, string bstrValue);
        string getResponseHeader(string bstrHeader);
        string getAllResponseHeaders();
        void send(object varBody);
        void abort();
        int status { get; }
        string statusText { get; }
        object responseXML { get; }
        string responseText { get; }
        object responseBody { get; }
        object responseStream { get; }
        int readyState { get; }
        object onreadystatechange { set; }
    }

    public interface XMLHTTP40 : IXMLHTTPRequest
    {
    }
}
