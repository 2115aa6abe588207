using Aras.ConversionFramework.Models.DAL;

namespace Aras.ConversionFramework.Models
{
    /// <summary>
    /// Represents a dependency file.
    /// </summary>
    internal class Dependency : ItemContext
    {
        /// <summary>
        /// Preinitializes a dependency file item in a DMS based on its type name and id.
        /// </summary>
        /// <param name="type">Type name of the dependency item.</param>
        /// <param name="id">Dependency item id.</param>
        internal Dependency(Aras.IOM.Item type, string id)
        {
            // The given item object becomes this instance's Item and is then modified in place by
            // setID.
            this.Item = type;
            this.Item.setID(id);
        }   
    }
}
