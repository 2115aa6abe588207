using System.Runtime.InteropServices;
using Converter;
using System;
using Converter.AdvancedMode;
using Converter.AmlMode;
using Converter.SimpleMode;
using Aras.Diagnostics;

namespace Aras.Client.Controls
{
    /// <summary>
    /// This is main class of Converter dll.
    /// During initialization it creates a converter for each mode.
    /// Then it has methods which provide functionality of convertation between different formats
    /// of data criteria description.
    /// </summary>
    [ComVisible(true),
    ClassInterface(ClassInterfaceType.None),
    Guid("0FDDA08B-7D69-422b-A60F-B9F075834BCD")]
    public class CriteriaConverter : IConverterComIncoming
    {
        /// <summary>
        /// Converters for Advanced Mode, Simple Mode and Aml Mode
        /// </summary>
        AdvancedModeCriteriaConverter advancedModeConverter =
            new AdvancedModeCriteriaConverter();
        /// <summary>
        /// Each converter is built once per CriteriaConverter, so grammar loading happens at
        /// construction, not per call.
        /// </summary>
        SimpleModeCriteriaConverter simpleModeConverter =
            new SimpleModeCriteriaConverter();
        AmlModeCriteriaConverter amlModeConverter =
            new AmlModeCriteriaConverter();

        #region Advanced Mode
        /// <summary>
        /// Returns Aml converted from Advanced Mode criteria and the given operation
        /// </summary>
        public string AdvancedToAml(string criteria, string operation, string nodeName)
        {
            try
            {
                // An operation name that is not a key in Operations throws KeyNotFoundException,
                // which is reported and rethrown below.
                return advancedModeConverter.ToAml(criteria, AdvancedModeCriteriaConverter.Operations[operation], nodeName);
            }
            catch (Exception e)
            {
                // Errors are reported here and then rethrown unchanged, so COM callers still
                // receive the failure.
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        #endregion

        #region Simple Mode
        /// <summary>
        /// Returns Aml converted from Simple Mode criteria
        /// </summary>
        public string SimpleToAml(string criteria, string nodeName)
        {
            try
            {
                // Returns null when the criteria text does not parse against the Simple Mode
                // grammar.
                return simpleModeConverter.ToAml(criteria, nodeName);
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }
        #endregion

        #region Aml Data
        /// <summary>
        /// Returns Advanced Mode criteria converted from Aml 
        /// </summary>
        public string AmlToAdvanced(string data)
        {
            try
            {
                return amlModeConverter.ToAdvancedMode(data);
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        /// <summary>
        /// Returns Simple Mode criteria converted from Aml 
        /// </summary>
        public string AmlToSimple(string data)
        {
            try
            {
                return amlModeConverter.ToSimpleMode(data);
            }
            catch (Exception e)
            {
                UnhandledErrorHandler.HandleException(e);
                throw;
            }
        }

        #endregion

    }

}
