/*
 * Stores objects against classifications of a ClassStructure and retrieves them through the class
 * tree. Two parallel lists hold, at each index, a structure item and the object registered for it.
 * AddObject appends to both, and GetObjects gathers every object registered at a class or at any
 * of its ancestors. ClassableStrings exposes this for strings.
 */
using System;
using System.Collections;
using System.Linq;

namespace Aras.Server.Core
{
    [Serializable()]
    internal class ClassableItems
    {
        [NonSerialized()]
        private ClassStructure _classStructure;

        internal ClassStructure classStructure
        {
            get
            {
                return _classStructure;
            }
        }

        internal int Count
        {
            get
            {
                return classStructs.Count;
            }
        }

        /// <summary>
        /// Index i of classStructs and Objs4ClassStructs belong together, which is why both lists
        /// are only ever appended to together.
        /// </summary>
        [NonSerialized()]
        protected ArrayList classStructs = new ArrayList();
        protected ArrayList Objs4ClassStructs = new ArrayList();


        internal ClassableItems(ClassStructure classStructure)
        {
            if (classStructure == null)
            {
                throw new ArgumentException("classStructure must not be nothing");
            }

            _classStructure = classStructure;
        }

        protected void AddObject(string classification, object obj)
        {
            ClassStructureItem csItm = classStructure.Item(classification);
            // A classification not found in the structure is dropped without error, and Count does
            // not change.
            if (csItm != null)
            {
                classStructs.Add(csItm);
                Objs4ClassStructs.Add(obj);
            }

        }

        protected ArrayList GetObjects(string classification)
        {
            var retVal = new ArrayList();
            int csItmsCntr = 0;
            int idx = 0;
            ClassStructureItem lookedForCsItm = classStructure.Item(classification);
            ClassStructureItem iterCsItm = null;
            if (lookedForCsItm != null)
            {
                ClassStructureItem[] classStructureItems = classStructure.Items.ToArray();
                // Items are scanned from last to first; each class that is the looked-for one or
                // one of its ancestors contributes all its objects in the order they were added,
                // and an unknown classification gives an empty list.
                for (csItmsCntr = classStructureItems.Count() - 1; csItmsCntr >= 0; csItmsCntr += -1)
                {
                    {
                        iterCsItm = classStructureItems[csItmsCntr];
                        if (classStructure.LtOrEq(iterCsItm, lookedForCsItm))
                        {
                            idx = classStructs.IndexOf(iterCsItm);
                            while (idx > -1)
                            {
                                retVal.Add(Objs4ClassStructs[idx]);
                                idx = classStructs.IndexOf(iterCsItm, idx + 1);
                            }
                        }
                    }
                }
            }
            return retVal;
        }
    }

    [Serializable()]
    internal class ClassableStrings : ClassableItems
    {
        internal ClassableStrings(ClassStructure classStructure)
            : base(classStructure)
        {
        }

        internal void Add(string classification, string str)
        {
            AddObject(classification, str);
        }

        internal string[] Items(string classification)
        {
            // Every object reaching this list came through Add as a string, so the conversion to a
            // string array holds.
            return (string[])GetObjects(classification).ToArray(typeof(string));
        }
    }
}
