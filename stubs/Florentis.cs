// Stand-in for the signature control library (Florentis) of the signature pad's SDK, a Windows COM
// library bound to the pad device. It holds only the members that frmFirma calls. With no pad there
// is no ink: RenderBitmap writes a bitmap of the background colour.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Windows.Forms;

namespace Florentis
{
	public delegate object WizardEventHandler(object clt, object id, object type);

	/// <summary>
	/// Holds the handler that the wizard control calls for the pad's buttons.
	/// </summary>
	public class WizardCallback
	{
		public WizardEventHandler EventHandler { get; set; }
	}

	[Flags]
	public enum RBFlags
	{
		RenderOutputFilename = 1,
		RenderColor24BPP = 2,
		RenderBackgroundTransparent = 4,
		RenderEncodeData = 8,
		RenderBothSignatureAndImage = 16
	}

	public class SigObj
	{
		public void RenderBitmap(string file, int width, int height, string mimeType, float inkWidth, int inkColor,
			int backgroundColor, float paddingX, float paddingY, RBFlags flags)
		{
			using (Bitmap bitmap = new Bitmap(width, height))
			using (Graphics g = Graphics.FromImage(bitmap))
			{
				g.Clear(ColorTranslator.FromOle(backgroundColor));
				bitmap.Save(file, ImageCodecInfo.GetImageEncoders().First(codec => codec.MimeType == mimeType), null);
			}
		}
	}

	/// <summary>
	/// A plain Control in place of the SDK's ActiveX signature control, so that a form holding it
	/// can be made where ActiveX cannot be hosted.
	/// </summary>
	public class AxSigCtl : Control, ISupportInitialize
	{
		public AxHost.State OcxState { get; set; }

		public SigObj Signature { get; } = new SigObj();

		public void BeginInit()
		{
		}

		public void EndInit()
		{
		}
	}
}
