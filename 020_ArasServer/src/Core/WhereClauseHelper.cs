/*
 * Checks a caller's where clause against a parser built once from two embedded XML resources, then
 * wraps the clause in parentheses with a trailing marker comment. ValidateAndEscapeWhereClause
 * calls ValidateClause, which parses the clause, asks the parse result whether it is valid, and
 * throws InvalidWhereClauseException on either failure.
 */
using System;
using System.Reflection;
using Aras.VisualBasic.CompilerServices;

namespace Aras.Server.Core
{
    internal class WhereClauseHelper
    {
        #region Properties
        private IErrorLookup _errorLookup;
        internal IErrorLookup ErrorLookup
        {
            get
            {
                return _errorLookup;
            }
            set
            {
                _errorLookup = value;
            }
        }
        #endregion

        #region Singleton
        /// <summary>
        /// The analyzer is built once by the static initializer and shared by all instances. A
        /// failure while loading the resources surfaces as TypeInitializationException on first use
        /// of the class.
        /// </summary>
        private static readonly Aras.Client.Controls.ISyntaxAnalyzer BisonWhereClauseAnalyzer = InitSyntaxAnalyzer();

        /// <summary>
        /// Initializes syntax analyzer.
        /// </summary>
        /// <returns>Instance of Aras.Client.Controls.ISyntaxAnalyzer.</returns>
        private static Aras.Client.Controls.ISyntaxAnalyzer InitSyntaxAnalyzer()
        {
            Assembly execAssembly = Assembly.GetExecutingAssembly();

            Aras.Client.Controls.ISyntaxAnalyzerFactory factory = new Aras.Client.Controls.BaseSyntaxAnalyzerFactory();

            Aras.Client.Controls.LexicalAnalyzer lexicalAnalyzer;

            // Each stream is disposed when its using block ends, so it has to be fully read inside
            // the constructor or factory call.
            using (System.IO.Stream vocabularyStream = execAssembly.GetManifestResourceStream("WhereClauseValidator.vocabulary_whereClauseAnalyzer.xml"))
            {
                lexicalAnalyzer = new Aras.Client.Controls.LexicalAnalyzer(vocabularyStream);
            }

            Aras.Client.Controls.ISyntaxAnalyzer bisonWhereClauseAnalyzer;

            using (System.IO.Stream grammarStream = execAssembly.GetManifestResourceStream("WhereClauseValidator.grammar_whereClauseAnalyzer.xml"))
            {
                bisonWhereClauseAnalyzer = factory.CreateInstance(lexicalAnalyzer, grammarStream, null, true);
            }

            return bisonWhereClauseAnalyzer;
        }

        #endregion

        private void ValidateClause(string whereClause)
        {
            if(String.IsNullOrEmpty(whereClause))
            {
                //nothing to do
                return;
            }

            // A fresh dispatcher for each call holds this parse's results, which the reflective
            // check below reads.
            Aras.Client.Controls.IOnReduceDispatcher dispatcher = BisonWhereClauseAnalyzer.CreateOnReduceDispatcher();

            try
            {
                BisonWhereClauseAnalyzer.Parse(dispatcher, whereClause);
            }
            catch (Aras.Client.Controls.ParseException exception)
            {
                // Only ParseException is translated, and it is kept as the inner exception; other
                // exceptions from Parse propagate unchanged.
                throw ServerExceptionFactory.Create(ErrorLookup, typeof(Aras.Server.Core.InvalidWhereClauseException), null, exception, null);
            }


            System.Reflection.MethodInfo IsValidMethodInfo = BisonWhereClauseAnalyzer.ExecutableType.GetMethod("IsWhereClauseValid");

            object[] arguments = new object[0];

            // The boxed result goes through the VB wrapper, where a null result reads as false and
            // so rejects the clause.
            bool valid = Conversions.ToBoolean( IsValidMethodInfo.Invoke(dispatcher, arguments));

            if(!valid)
            {
                throw ServerExceptionFactory.Create(ErrorLookup,typeof(Aras.Server.Core.InvalidWhereClauseException));
            }
        }

        /// <summary>
        /// Does where clause validation and enclose it with necessary additional symbols.
        /// </summary>
        /// <param name="whereClause">Where clause.</param>
        /// <returns></returns>
        internal string ValidateAndEscapeWhereClause(string whereClause)
        {
            ValidateClause(whereClause);

            return (" ( " + whereClause + " ) /*WhereClauseHelper marker*/ ");
        }
    }
}
