/*
 * Describes one node of a feature tree: its name, its parent feature and whether it needs explicit
 * activation. All three values are set once in the constructor and only read afterwards through
 * the IFeature properties.
 */
using System.Diagnostics.CodeAnalysis;

#pragma warning disable 1591

namespace Aras.Server.Licensing
{
    #region Feature

    internal class Feature : IFeature
    {
        /// <summary>
        /// Stores the arguments as given, without checks; the parent is whatever IFeature the
        /// caller passes.
        /// </summary>
        internal Feature(string name, IFeature parentFeature, bool isRequiredExplicitActivation)
        {
            _name = name;
            _parentFeature = parentFeature;
            _isRequiredExplicitActivation = isRequiredExplicitActivation;
        }

        #region Implements IFeature

        public string Name
        {
            get
            {
                return _name;
            }
        }

        public bool IsRequiredExplicitActivation
        {
            get
            {
                return _isRequiredExplicitActivation;
            }
        }

        public IFeature ParentFeature
        {
            get
            {
                return _parentFeature;
            }
        }

        #endregion

        /// <summary>
        /// Readonly, so a Feature cannot change after it is built.
        /// </summary>
        private readonly string _name;
        private readonly bool _isRequiredExplicitActivation;
        private readonly IFeature _parentFeature;
    }

    #endregion
}

#pragma warning restore 1591
