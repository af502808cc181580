/*
 * Compresses another HttpContent while it is written to the request stream: Criar builds the
 * wrapper, and SerializeToStreamAsync copies the inner content through the chosen compressor.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace com.obvovio.droid.agent
{
	/// <summary>
	/// Request body sent compressed: the inner content's bytes go out through gzip or deflate,
	/// with its headers kept and Content-Encoding naming the method.
	/// </summary>
	public class CompressedContent : HttpContent
	{
		private readonly HttpContent original;
		private readonly string metodo;

		/// <summary>
		/// Private, so wrappers come only from Criar; the name is lower-cased first, so "GZip" is
		/// accepted.
		/// </summary>
		private CompressedContent(HttpContent content, string encodingType)
		{
			original = content;
			metodo = encodingType.ToLowerInvariant();
			if (metodo != "gzip" && metodo != "deflate")
			{
				throw new InvalidOperationException("Compressão não suportada: " + encodingType);
			}
			// The headers are copied before Content-Encoding is added, so the body keeps the inner
			// content's headers.
			foreach (var h in original.Headers)
			{
				Headers.TryAddWithoutValidation(h.Key, h.Value);
			}
			Headers.ContentEncoding.Add(metodo);
		}

		public static HttpContent Criar(HttpContent content, string encodingType)
		{
			return new CompressedContent(content, encodingType);
		}

		protected override bool TryComputeLength(out long length)
		{
			length = -1;
			return false;
		}

		protected override async Task SerializeToStreamAsync(Stream stream, TransportContext context)
		{
			// leaveOpen is true, so disposing the compressor writes its final block but leaves the
			// request stream open.
			Stream cs = metodo == "gzip" ? new GZipStream(stream, CompressionMode.Compress, true) : (Stream)new DeflateStream(stream, CompressionMode.Compress, true);
			using (cs)
			{
				await original.CopyToAsync(cs);
			}
		}
	}
}
