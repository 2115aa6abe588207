// The connectors import this namespace; the classes that were in it are not in the code.
namespace Aras.Client.Controls.Experimental
{
}
