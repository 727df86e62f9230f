/*
 * Turns an app API HTTP response into SellaroToAppMessage objects. The Messages getter reads the
 * response on first access and caches the result, since reading consumes the response stream;
 * later calls return the cached sequence. A 204 gives no messages, an application/json body gives
 * one, and a multipart/mixed body gives one per part, each deserialized with the type list from
 * the injected service. Any other content type throws. Dispose closes the response.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using BelvoTia.Common.Messages;
using Sellaro.Serialization;
using Sellaro.BelvoTia.ClientLibrary.Data.TypeMapping;

namespace BelvoTia.Common
{
	public class AppV2ApiMessageReader : IDisposable
	{
		private readonly HttpWebResponse _apiResponse;
		private readonly ITypesWithModifiedAssemblyNameService _typesWithModifiedAssemblyNameService;
		/// <summary>
		/// Null until Messages first finishes; afterwards holds the sequence returned on every
		/// later access.
		/// </summary>
		private IEnumerable<SellaroToAppMessage> _messages;

		public AppV2ApiMessageReader(HttpWebResponse apiResponse, ITypesWithModifiedAssemblyNameService typesWithModifiedAssemblyNameService)
		{
			_apiResponse = apiResponse;
			_typesWithModifiedAssemblyNameService = typesWithModifiedAssemblyNameService;
		}

		public IEnumerable<SellaroToAppMessage> Messages
		{
			get
			{
				if (_messages != null)
				{
					return _messages;
				}

				// Checked first: a 204 has no body, so it maps straight to an empty sequence.
				if (_apiResponse.StatusCode == HttpStatusCode.NoContent)
				{
					// No content
					_messages = Enumerable.Empty<SellaroToAppMessage>();
				} 
				else if (_apiResponse.ContentType.StartsWith("application/json"))
				{
					// Single message
					using (Stream responseStream = _apiResponse.GetResponseStream())
					{
						using (StreamReader reader = new StreamReader(responseStream, Encoding.UTF8))
						{
							string responseJson = reader.ReadToEnd();
							// The cast throws if the JSON deserializes to a type other than
							// SellaroToAppMessage.
							_messages = new[] { (SellaroToAppMessage)responseJson.DeserializeJson(_typesWithModifiedAssemblyNameService.GetAllTypesWithModifiedAssemblyName()) };
						}
					}
				}
				else if (_apiResponse.ContentType.StartsWith("multipart/mixed"))
				{
					// A message wrapped with exception handling middleware perhaps
					using (MultipartMimeReader mimeReader = new MultipartMimeReader(_apiResponse))
					{
						List<SellaroToAppMessage> messages = new List<SellaroToAppMessage>();
						foreach (WebResponseMimePart messagePart in mimeReader.Parts)
						{
							// A charset is required because the part's Encoding turns the raw Body
							// bytes into the JSON string.
							if (messagePart.Encoding == null)
							{
								throw new Exception("The app api should always send a charset in it's response");
							}
							if (!messagePart.ContentType.StartsWith("application/json"))
							{
								throw new Exception("The app api should always send application/json message parts");
							}
							string json = messagePart.Encoding.GetString(messagePart.Body);
							messages.Add((SellaroToAppMessage)json.DeserializeJson(_typesWithModifiedAssemblyNameService.GetAllTypesWithModifiedAssemblyName()));
						}
						// Assigned only after every part decodes, so a part that throws leaves
						// _messages null rather than partly filled.
						_messages = messages;
					}
				}
				else
				{
					// No idea what this is...
					throw new Exception("Unrecognised App Api response");
				}

				return _messages;
			}
		}

		public void Dispose()
		{
			_apiResponse.Close();
		}
	}
}
