/*
 * Converts Simple Mode criteria into Aml. It reads a vocabulary and a grammar embedded in the
 * assembly, and from them builds a lexer and a parser once per instance. For each call, a new
 * SimpleToAml collects the reductions and then fills copies of the XML template.
 */
using System;
using System.Reflection;
using System.IO;
using Aras.Client.Controls;


namespace Converter.SimpleMode
{
    class SimpleModeCriteriaConverter
    {
        ILexicalAnalyzer lex_convertToAml;
        ISyntaxAnalyzer bison_convertToAml;
        static ISyntaxAnalyzerFactory factory = new BaseSyntaxAnalyzerFactory();

        void InitializeConverter()
        {
            // Returns the assembly of the method that called InitializeConverter, which here is
            // this class's constructor, so the resources come from this same assembly.
            Assembly me = System.Reflection.Assembly.GetCallingAssembly();
            using (Stream vocabulServer = me.GetManifestResourceStream("Converter.Grammars.SimpleMode.vocabulary.xml"))
            {
                lex_convertToAml = new LexicalAnalyzer(vocabulServer);
            }
            using (Stream grammar = me.GetManifestResourceStream("Converter.Grammars.SimpleMode.grammar.xml"))
            {
                // The parser reports its reductions to a SimpleToAml receiver.
                bison_convertToAml = factory.CreateInstance(lex_convertToAml, grammar, typeof(SimpleToAml), false);
            }            
        }

        public SimpleModeCriteriaConverter()
        {
            InitializeConverter();
        }

        public string ToAml(string data, string xmlTemplate)
        {
            SimpleToAml simpleToAml = new SimpleToAml();
            // A parse that fails gives null instead of an exception.
            if (!bison_convertToAml.Parse(simpleToAml, data))
                return null;
            System.Xml.XmlNode node = simpleToAml.Parse(xmlTemplate);
            return node.OuterXml;
        }

    }
}
