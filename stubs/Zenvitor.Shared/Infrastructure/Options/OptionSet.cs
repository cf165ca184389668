// Stand-in for the maker's Zenvitor.Infrastructure.Options.OptionSet: reads "Name: value" lines
// (such as a request's header lines) into the action registered for the name and hands back the
// lines no option took.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.Infrastructure.Options
{
    public class OptionSet : IEnumerable<KeyValuePair<string, Action<string>>>
    {
        private readonly List<KeyValuePair<string, Action<string>>> options = new List<KeyValuePair<string, Action<string>>>();
        private readonly bool ignoreCase;
        private readonly bool ignoreDashes;

        /// <param name="ignoreCase">Names match in any case.</param>
        /// <param name="ignoreDashes">A '-' in a name is not compared, so "UserAgent:" reads "User-Agent: x".</param>
        public OptionSet(bool ignoreCase, bool ignoreDashes)
        {
            this.ignoreCase = ignoreCase;
            this.ignoreDashes = ignoreDashes;
        }

        /// <param name="prototype">The name followed by ':'; the action gets the text after the colon.</param>
        public void Add(string prototype, Action<string> action)
        {
            options.Add(new KeyValuePair<string, Action<string>>(Key(prototype), action));
        }

        /// <summary>Runs the option of each line it names; returns the other lines, in order.</summary>
        public IEnumerable<string> Parse(IEnumerable<string> lines)
        {
            var rest = new List<string>();
            foreach (var line in lines)
            {
                int colon = line.IndexOf(':');
                var key = colon > 0 ? Key(line.Substring(0, colon + 1)) : null;
                var option = options.FirstOrDefault(o => o.Key == key);
                if (option.Value != null)
                    option.Value(line.Substring(colon + 1));
                else
                    rest.Add(line);
            }
            return rest;
        }

        private string Key(string name)
        {
            name = name.Trim();
            if (ignoreDashes)
                name = name.Replace("-", "");
            return ignoreCase ? name.ToLowerInvariant() : name;
        }

        public IEnumerator<KeyValuePair<string, Action<string>>> GetEnumerator()
        {
            return options.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
