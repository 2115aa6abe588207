/*
 * Wraps the update instructions used to edit an item; the parameterless constructor supplies a new
 * default instance, so neither constructor leaves the field null.
 */
using System;

namespace Aras.Server.Core
{
    // /<summary>
    // / Edit item
    // /</summary>
    internal class EditItemInstructions
    {
        internal UpdateItemInstructions UpdateInstructions;

        internal EditItemInstructions() : this(new UpdateItemInstructions())
        {
        }

        internal EditItemInstructions(UpdateItemInstructions updateInstructions)
        {
            if (updateInstructions == null)
            {
                throw new System.ArgumentNullException("updateInstructions");
            }
            this.UpdateInstructions = updateInstructions;
        }
    }
}
