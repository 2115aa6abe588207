/*
 * Holds one locator row: container type, container, container property and file ids.
 */
namespace Aras.Server.Core.Files
{
	internal class FileContainerLocatorInfo
	{
		internal string ContainerTypeId { get; set; }

		internal string ContainerId { get; set; }

		internal string ContainerPropertyName { get; set; }

		internal string FileId { get; set; }
	}
}
