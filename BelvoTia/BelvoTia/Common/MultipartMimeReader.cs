using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;

namespace BelvoTia.Common
{
    /// <summary>
    /// Reads the parts of a multipart (e.g. multipart/mixed) HTTP response body.
    /// </summary>
    public class MultipartMimeReader : IDisposable
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding("iso-8859-1");
        private readonly Stream _responseStream;
        private readonly string _boundary;
        private List<WebResponseMimePart> _parts;

        public MultipartMimeReader(HttpWebResponse response)
        {
            _boundary = new System.Net.Mime.ContentType(response.ContentType).Parameters["boundary"];
            _responseStream = response.GetResponseStream();
        }

        /// <summary>
        /// Read once, on first use.
        /// </summary>
        public IEnumerable<WebResponseMimePart> Parts
        {
            get { return _parts ?? (_parts = ReadParts()); }
        }

        private List<WebResponseMimePart> ReadParts()
        {
            var body = new MemoryStream();
            _responseStream.CopyTo(body);
            // Latin-1 maps each byte to one char, so the body bytes survive the split unchanged.
            var sections = Latin1.GetString(body.ToArray()).Split(new[] { "--" + _boundary }, StringSplitOptions.None);

            var parts = new List<WebResponseMimePart>();
            // The first section is the preamble; the one starting with "--" closes the body.
            foreach (var section in sections.Skip(1).TakeWhile(s => !s.StartsWith("--")))
            {
                var headerEnd = section.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                var content = section.Substring(headerEnd + 4);
                if (content.EndsWith("\r\n"))
                {
                    content = content.Substring(0, content.Length - 2);
                }
                var contentType = section.Substring(0, headerEnd).Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries)
                    .Where(h => h.StartsWith("Content-Type:", StringComparison.OrdinalIgnoreCase))
                    .Select(h => h.Substring("Content-Type:".Length).Trim())
                    .FirstOrDefault() ?? "text/plain";
                parts.Add(new WebResponseMimePart(contentType, Latin1.GetBytes(content)));
            }
            return parts;
        }

        public void Dispose()
        {
            _responseStream.Dispose();
        }
    }

    /// <summary>
    /// One part of a multipart response: its content type, the encoding its charset names (null
    /// without one) and its body.
    /// </summary>
    public class WebResponseMimePart
    {
        public WebResponseMimePart(string contentType, byte[] body)
        {
            ContentType = contentType;
            Body = body;
            var charset = new System.Net.Mime.ContentType(contentType).CharSet;
            Encoding = string.IsNullOrEmpty(charset) ? null : Encoding.GetEncoding(charset);
        }

        public string ContentType { get; private set; }
        public Encoding Encoding { get; private set; }
        public byte[] Body { get; private set; }
    }
}
