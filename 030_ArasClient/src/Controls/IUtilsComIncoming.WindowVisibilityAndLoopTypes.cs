/*
 * Adds a window visibility query to the partial IUtilsComIncoming interface and declares internal
 * helpers: a three-way modal loop message action and two parameterless callbacks.
 */
namespace Aras.Client.Controls
{
	using System;
	using System.Runtime.InteropServices;
	using Aras.Client.Controls.Drag;

	public partial interface IUtilsComIncoming
	{
		bool   IsWindowVisible (object window);
	}

	internal enum ModalLoopMessageAction { Dispatch, Skip, Delay }
	internal delegate void OnTimeIntervalHandler();
	internal delegate void OnLoadHandler();
}
