/*
 * Groups pages as a list of Document objects, created empty by the constructor.
 */
using System;
using System.Collections.Generic;

namespace Sellaro.Documents
{
    [Serializable]
    public class MultiPageDocument
    {
        public MultiPageDocument()
        {
            Pages = new List<Document>();
        }
        public IList<Document> Pages { get; set; }
    }
}
