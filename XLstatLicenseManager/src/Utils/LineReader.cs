using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;

namespace Utils
{
    /// <summary>The lines of the reader that a function makes, read as they are enumerated.</summary>
    public class LineReader : IEnumerable<string>
    {
        private readonly Func<TextReader> mOpen;

        public LineReader(Func<TextReader> open)
        {
            mOpen = open;
        }

        public IEnumerator<string> GetEnumerator()
        {
            using (var reader = mOpen())
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                    yield return line;
            }
        }

        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
