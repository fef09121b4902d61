/*
 * Name and bytes of one embedded file, settable only inside the assembly, with a file type derived
 * from the name.
 */
using System;

namespace valvivex.Pdf.Utils.Model
{
    public class PdfAttachment
	{
		public string Name { get; internal set; }

		public byte[] Content { get; internal set; }

		public string FileType
		{ 
			get 
			{
				// Takes the text after the last dot: "a.tar.gz" gives "gz", and "readme" gives "".
				if (String.IsNullOrEmpty(this.Name) || Name.LastIndexOf(".") == -1)
					return "";
				else
					return this.Name.Substring(this.Name.LastIndexOf(".") + 1);
			}
		}

		public PdfAttachment(string attachedFileName, byte[] attachedFileBytes)
		{
			this.Name = attachedFileName;
			this.Content = attachedFileBytes;
		}
	}
}
