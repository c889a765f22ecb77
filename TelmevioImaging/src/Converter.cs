using System;
using System.Collections.Generic;
using System.Drawing.Drawing2D;
using System.IO;
using Telmevio.Common;
using UglyToad.PdfPig.Core;
using UglyToad.PdfPig.Writer;
using Vintasoft.Imaging;
using Vintasoft.Imaging.Codecs.Decoders;
using PdfDocument = UglyToad.PdfPig.PdfDocument;

namespace Telmevio.Imaging
{
	public static class Converter
	{
		/// <summary>Leaves the pages at the resolution they come with.</summary>
		public static bool DisableRendering { get; set; }

		/// <summary>Renders the pages at 300 dpi, the resolution recognition regions are given in.</summary>
		public static void SetRenderingSettings(ref ImageCollection images)
		{
			images.SetRenderingSettings(new RenderingSettings(300, 300, InterpolationMode.HighQualityBicubic, SmoothingMode.None));
		}

		public static bool IsImageValid(VintasoftImage image)
		{
			return image != null && image.Width > 0 && image.Height > 0;
		}

		/// <summary>
		/// Writes one PDF with every page of the files in their order: PDF pages as they are, each
		/// image page at its size. With append, the pages of an existing target come first.
		/// </summary>
		public static void ConvertToPdf(List<TelmevioFile> files, string targetPdfPath, bool append)
		{
			var builder = new PdfDocumentBuilder();
			var sources = new List<PdfDocument>();
			try
			{
				var paths = new List<string>();
				if (append && File.Exists(targetPdfPath))
					paths.Add(targetPdfPath);
				paths.AddRange(files.ConvertAll(f => f.Path));
				foreach (var path in paths)
				{
					if (Path.GetExtension(path).Equals(".pdf", StringComparison.OrdinalIgnoreCase))
					{
						var source = PdfDocument.Open(File.ReadAllBytes(path));
						sources.Add(source);
						for (int page = 1; page <= source.NumberOfPages; page++)
							builder.AddPage(source, page);
						continue;
					}
					using (var images = new ImageCollection())
					{
						images.Add(path);
						foreach (var image in images)
						{
							double width = image.Width * 72.0 / image.Resolution.Horizontal, height = image.Height * 72.0 / image.Resolution.Vertical;
							using (var png = image.GetAsStream())
								builder.AddPage(width, height).AddPng(png, new PdfRectangle(0, 0, width, height));
						}
					}
				}
				File.WriteAllBytes(targetPdfPath, builder.Build());
			}
			finally
			{
				sources.ForEach(s => s.Dispose());
			}
		}
	}
}
