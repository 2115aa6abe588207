/*
 * Carries the capture settings that ScreenshotManager.ParseParams fills by matching each property
 * name inside a Name:value entry; a property that is not set keeps its default, zero or null.
 */
namespace Aras.Client.Controls.Printing
{
    internal class ScreenshotObject
    {
        public int WindowLocationX { get; set; }

        public int WindowLocationY { get; set; }

        public int ScreenshotHeight { get; set; }

        public int ScreenshotWidth { get; set; }

        public int ScrollbarHeight { get; set; }

        public int ScrollbarWidth { get; set; }

        public int CurrentWindowPositionX { get; set; }

        public int CurrentWindowPositionY { get; set; }

        public int IeVersion { get; set; }

        public string Base64Image { get; set; }
    }
}
