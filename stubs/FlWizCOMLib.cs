// Stand-in for the wizard control's type library (FlWizCOMLib) of the signature pad's SDK, a
// Windows COM library bound to the pad device. It holds only the members that AxWizCtl and frmFirma
// call. Nothing implements IWizCtl2 here: on Windows the SDK's control hands it to AxWizCtl.
using System.Runtime.InteropServices;

namespace FlWizCOMLib
{
	public enum ObjectType
	{
		ObjectText,
		ObjectSignature,
		ObjectButton,
		ObjectCheckbox
	}

	public enum PrimitiveType
	{
	}

	public interface IWizCtl2
	{
		uint BackColor { get; set; }
		int BorderStyle { get; set; }
		int BorderWidth { get; set; }
		uint BorderColor { get; set; }
		bool BorderVisible { get; set; }
		stdole.IFontDisp Font { get; set; }
		bool InkingPad { get; }
		bool EnableWizardDisplay { get; set; }
		short PadWidth { get; set; }
		short PadHeight { get; set; }
		float Zoom { get; set; }
		string Properties { set; }
		object Licence { get; set; }
		bool PadConnect();
		void PadDisconnect();
		void Reset();
		void AddObject(ObjectType objType, string id, object x, object y, [Optional] object objData, [Optional] object options);
		void AddPrimitive(PrimitiveType primType, object x1, object y1, object x2, object y2, [Optional] object primData, [Optional] object options);
		object GetObjectState(string id);
		void SetEventHandler(object handler);
		void Display();
		void FireClick(string id);
		object GetProperty(string name);
		bool SetProperty(string name, object value);
	}

	public interface _IWizCtlEvents
	{
		void PadEvent(object wizCtl, string id, object eventType);
	}
}
