using System;
using System.Collections;
using System.Collections.Specialized;

namespace Aras.Server.Core
{
    /// <summary>
    /// The HTTP context of the current request, or of the application when there is none.
    /// </summary>
    internal interface IInnovatorContext
    {
        void WriteTrace(string message);

        void WriteTrace(string message, string category);

        IInnovatorApplication Application { get; }

        IDictionary Items { get; }

        NameValueCollection ServerVariables { get; }

        IInnovatorSession Session { get; }

        Uri Url { get; }

        string UserHostAddress { get; }

        string AppRelativeCurrentExecutionFilePath { get; }

        /// <summary>
        /// Reads the HTTP_ header of that name, else the query string parameter.
        /// </summary>
        string GetContextVariable(string name);
    }
}
