/*
 * A feature links to a ParentFeature, which lets features form a hierarchy.
 */
namespace Aras.Server.Licensing
{
	internal interface IFeature
	{
        string Name { get; }
        bool IsRequiredExplicitActivation { get; }
        IFeature ParentFeature { get; }
    }
}
