namespace Aras.ConversionFramework.Proxy
{
    /// <summary>
    /// Handles the ConvertCompleted event of ConversionService.
    /// </summary>
    public delegate void ConvertCompletedEventHandler(object sender, ConvertCompletedEventArgs e);
}
