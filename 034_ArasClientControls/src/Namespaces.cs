// The editor's files import these namespaces; the classes that were in them are not in the code.
namespace Aras.Client.Controls.ItemsGrid
{
}

namespace Aras.Client.Controls.Experimental.ItemContextMenu
{
}
