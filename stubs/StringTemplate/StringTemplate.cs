// Stand-in for the StringTemplate 3 library (namespace Antlr.StringTemplate, ~/bin/StringTemplate.dll)
// that the pages render with. No registry serves that API, so this holds only the members the pages
// call and hands the rendering on to Antlr4.StringTemplate (StringTemplate 4) with '$' delimiters.
using System.Collections.Generic;
using Antlr4.StringTemplate;

namespace Antlr.StringTemplate
{
    /// <summary>Named templates that refer to each other ($name()$).</summary>
    public class StringTemplateGroup
    {
        // StringTemplate 4 refuses attributes a group template does not declare, so the group keeps
        // the texts and every instance is a fresh template over its text that resolves the others here.
        private readonly Dictionary<string, string> texts = new Dictionary<string, string>();
        private readonly TemplateGroup group = NewGroup();

        public StringTemplateGroup(string name)
        {
        }

        public void DefineTemplate(string name, string template)
        {
            texts[name] = template;
            // 'it' takes the element when a list is applied to the template ($list:name()$).
            group.DefineTemplate(name, template, new[] { "it" });
        }

        public bool IsDefined(string name)
        {
            return texts.ContainsKey(name);
        }

        public StringTemplate GetInstanceOf(string name)
        {
            return new StringTemplate(new Template(group, texts[name]));
        }

        public StringTemplate GetTemplateDefinition(string name)
        {
            return GetInstanceOf(name);
        }

        /// <summary>'$' delimiters; iterating a dictionary walks its values, as in StringTemplate 3.</summary>
        internal static TemplateGroup NewGroup()
        {
            return new TemplateGroup('$', '$') { IterateAcrossValues = true };
        }
    }

    /// <summary>A template with its attributes; ToString renders it.</summary>
    public class StringTemplate
    {
        private readonly Template template;

        public StringTemplate(string template) : this(new Template(StringTemplateGroup.NewGroup(), template))
        {
        }

        internal StringTemplate(Template template)
        {
            this.template = template;
        }

        /// <summary>Setting a name again adds a value: the attribute becomes a list.</summary>
        public void SetAttribute(string name, object value)
        {
            template.Add(name, value);
        }

        public override string ToString()
        {
            return template.Render();
        }
    }
}
