/*
 * Memberless class; an instance carries nothing but its object identity.
 */
namespace Aras.Client.Controls.ImageLoader
{
    class Locker
    {
        
        internal Locker()
        { }
    }
}
