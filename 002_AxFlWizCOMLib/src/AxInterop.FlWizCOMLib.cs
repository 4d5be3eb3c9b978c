/*
 * Hosts an ActiveX control inside a Windows Forms AxHost so managed code can set its properties,
 * call its methods and receive its events. AttachInterfaces casts the hosted object to IWizCtl2
 * and stores it in ocx. CreateSink then uses ocx to connect an AxWizCtlEventMulticaster as the
 * _IWizCtlEvents sink, and DetachSink disconnects it through the saved cookie. Most members
 * forward to ocx and throw InvalidActiveXStateException while it is null. Events from the control
 * enter the multicaster's PadEvent, which wraps the arguments in _IWizCtlEvents_PadEventEvent and
 * calls RaiseOnPadEvent on the owning AxWizCtl, which invokes the subscribers of PadEvent.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Drawing;

namespace AxFlWizCOMLib
{
	/// <summary>
	/// The CLSID in this attribute is the same string passed to the base constructor, so the
	/// designer and the runtime create the same COM class.
	/// </summary>
	[DefaultEvent("PadEvent")]
	[AxHost.ClsidAttribute("{7aa34bd8-c52e-4f8b-a890-b478a209071e}")]
	[DesignTimeVisible(true)]
	public  class AxWizCtl : AxHost
	{
		/// <summary>
		/// Stays null until AttachInterfaces succeeds; the checks in each member below rely on
		/// this.
		/// </summary>
		private FlWizCOMLib.IWizCtl2 ocx;
		/// <summary>
		/// The sink object built in CreateSink; it holds a reference back to this control so it can
		/// raise PadEvent here.
		/// </summary>
		private AxWizCtlEventMulticaster eventMulticaster;
		/// <summary>
		/// The connection-point link made in CreateSink; DetachSink needs it to stop event
		/// delivery.
		/// </summary>
		private AxHost.ConnectionPointCookie cookie;

		/// <summary>
		/// Backing delegate for PadEvent; null when nobody is subscribed, and replaced only through
		/// the compare-exchange loops in the event accessors.
		/// </summary>
		private _IWizCtlEvents_PadEventEventHandler PadEventEvent;

		public AxWizCtl() : base("7aa34bd8-c52e-4f8b-a890-b478a209071e")
		{
		}

		// Methods

		protected override void CreateSink()
		{
			// Create a delegate for the event in the multiplexer. When AxHost
			// sinks the events for the ActiveX control, the events will be multicast
			// to any managed event recipients.
			try
			{
				// The multicaster receives the COM callbacks, and passing this lets it route them
				// back to this instance.
				this.eventMulticaster = new AxWizCtlEventMulticaster(this);	//connect the delegate to the method that handles the event.

				// Hook up the multicaster event as the event sink

				this.cookie = new AxHost.ConnectionPointCookie(ocx, eventMulticaster, typeof(FlWizCOMLib._IWizCtlEvents));
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// If CreateSink failed, cookie is still null, and the resulting NullReferenceException is
		/// discarded by the catch below.
		/// </summary>
		protected override void DetachSink()
		{
			try
			{
				this.cookie.Disconnect();
			}
			catch (Exception)
			{
			}
		}

		/// <summary>
		/// If GetOcx returns an object that does not implement IWizCtl2, the cast throws and the
		/// catch leaves ocx null, so later calls throw InvalidActiveXStateException.
		/// </summary>
		protected override void AttachInterfaces()
		{
			// Get the interfaces

			try
			{
				// Control interfaces

				ocx = (FlWizCOMLib.IWizCtl2)GetOcx();
			}
			catch (Exception)
			{
			}
		}



		// Properties

		[DispId(-501)]
		[Browsable(true)]
		[ComAliasName("System.UInt32")]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public override System.Drawing.Color BackColor
		{
			get
			{
				// PropsValid guards against reading from a control that is not ready yet; in that
				// case the managed base value is returned.
				if (ocx != null && this.PropsValid())
				{
					return GetColorFromOleColor(ocx.BackColor);
				}
				return base.BackColor;
			}
			set
			{
				// The base value is set first, so the color is kept even when ocx is still null
				// and the getter's fallback returns it.
				base.BackColor = value;
				if (ocx != null)
				{
					// The control stores colors as OLE color values, so the Color is converted
					// before it is passed across.
					ocx.BackColor = GetOleColorFromColor(value);
				}
			}
		}

		[DispId(-504)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual int BorderStyle
		{
			get
			{
				// Unlike BackColor and Font, this and the other border properties have no managed
				// fallback and throw when the control is not attached.
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderStyle", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.BorderStyle;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderStyle", ActiveXInvokeKind.PropertySet);
				}
				ocx.BorderStyle = value;
			}
		}

		[DispId(-505)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual int BorderWidth
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderWidth", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.BorderWidth;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderWidth", ActiveXInvokeKind.PropertySet);
				}
				ocx.BorderWidth = value;
			}
		}

		[DispId(-503)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[ComAliasName("System.UInt32")]
		public virtual Color BorderColor
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderColor", ActiveXInvokeKind.PropertyGet);
				}
				// The same OLE color conversion as BackColor, in both directions.
				return GetColorFromOleColor(ocx.BorderColor);
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderColor", ActiveXInvokeKind.PropertySet);
				}
				ocx.BorderColor = GetOleColorFromColor(value);
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DispId(-519)]
		public virtual bool BorderVisible
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderVisible", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.BorderVisible;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("BorderVisible", ActiveXInvokeKind.PropertySet);
				}
				ocx.BorderVisible = value;
			}
		}


		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DispId(-512)]
		[ComAliasName("stdole.IFontDisp")]
		[Browsable(true)]
		public override System.Drawing.Font Font
		{
			get
			{
				if (ocx != null && this.PropsValid())
				{
					// The control returns a COM font object, which is converted to a managed Font
					// on every read.
					return GetFontFromIFont(ocx.Font);
				}
				return base.Font;
			}
			set
			{
				base.Font = value;
				if (ocx != null)
				{
					// GetIFontFromFont returns an untyped object, and this cast produces the
					// IFontDisp type the control's Font property expects.
					ocx.Font = (stdole.IFontDisp)(GetIFontFromFont(value));
				}
			}
		}


		[DispId(1)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual bool InkingPad
		{
			// This property has only a getter, so the value can be read but not assigned through
			// this wrapper.
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("InkingPad", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.InkingPad;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DispId(2)]
		public virtual bool EnableWizardDisplay
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("EnableWizardDisplay", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.EnableWizardDisplay;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("EnableWizardDisplay", ActiveXInvokeKind.PropertySet);
				}
				ocx.EnableWizardDisplay = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DispId(3)]
		public virtual short PadWidth
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("PadWidth", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.PadWidth;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("PadWidth", ActiveXInvokeKind.PropertySet);
				}
				ocx.PadWidth = value;
			}
		}

		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		[DispId(4)]
		public virtual short PadHeight
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("PadHeight", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.PadHeight;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("PadHeight", ActiveXInvokeKind.PropertySet);
				}
				ocx.PadHeight = value;
			}
		}

		[DispId(5)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual float Zoom
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("Zoom", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.Zoom;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("Zoom", ActiveXInvokeKind.PropertySet);
				}
				ocx.Zoom = value;
			}
		}

		[DispId(7)]
		[Browsable(false)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual string Properties
		{
			// This property has only a setter and is hidden from the property grid, so the value
			// can be assigned but never read back here.
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("Properties", ActiveXInvokeKind.PropertySet);
				}
				ocx.Properties = value;
			}
		}

		[DispId(6)]
		[DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
		public virtual object Licence
		{
			get
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("Licence", ActiveXInvokeKind.PropertyGet);
				}
				return ocx.Licence;
			}
			set
			{
				if (ocx == null)
				{
					throw new AxHost.InvalidActiveXStateException("Licence", ActiveXInvokeKind.PropertySet);
				}
				ocx.Licence = value;
			}
		}
		
		/// <summary>
		/// The result is whatever boolean the control returns; no state is kept on this side.
		/// </summary>
		public virtual bool PadConnect()
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("PadConnect", ActiveXInvokeKind.MethodInvoke);
			}
			return ocx.PadConnect();
		}

		public virtual void PadDisconnect()
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("PadDisconnect", ActiveXInvokeKind.MethodInvoke);
			}
			ocx.PadDisconnect();

		}

		public virtual void Reset()
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("Reset", ActiveXInvokeKind.MethodInvoke);
			}
			ocx.Reset();

		}

		public virtual void AddObject(FlWizCOMLib.ObjectType objType, string id, object x, object y)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("AddObject", ActiveXInvokeKind.MethodInvoke);
			}

			// The COM method takes six parameters, so the array holds six slots and the two
			// trailing ones are filled with Missing.Value so the control treats them as omitted.
			object[] paramsArray = new object[6];
			paramsArray[0] = objType;
			paramsArray[1] = id;
			paramsArray[2] = x;
			paramsArray[3] = y;
			paramsArray[4] = System.Reflection.Missing.Value;
			paramsArray[5] = System.Reflection.Missing.Value;

			// The method is looked up and called through reflection; any exception thrown by the
			// control therefore arrives wrapped in a TargetInvocationException, unlike the
			// six-argument overload, which calls ocx directly.
			System.Reflection.MethodInfo methodAddObject4 = typeof(FlWizCOMLib.IWizCtl2).GetMethod("AddObject");
			methodAddObject4.Invoke(ocx, paramsArray);
		}

		/// <summary>
		/// This overload omits only the options argument, passing Missing as the short form does.
		/// </summary>
		public virtual void AddObject(FlWizCOMLib.ObjectType objType, string id, object x, object y, object objData)
		{
			AddObject(objType, id, x, y, objData, System.Reflection.Missing.Value);
		}

		public virtual void AddObject(FlWizCOMLib.ObjectType objType, string id, object x, object y, object objData, object options)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("AddObject", ActiveXInvokeKind.MethodInvoke);
			}
			// All six arguments go straight to the interface method, so Missing.Value passed by
			// the five-argument overload reaches the control unchanged.
			ocx.AddObject(objType, id, x, y, objData, options);

		}

		public virtual void AddPrimitive(FlWizCOMLib.PrimitiveType primType, object x1, object y1, object x2,
			object y2)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("AddPrimitive", ActiveXInvokeKind.MethodInvoke);
			}

			// Seven slots match the seven parameters of the COM method; the last two, data and
			// options, are sent as Missing.Value.
			object[] paramsArray = new object[7];
			paramsArray[0] = primType;
			paramsArray[1] = x1;
			paramsArray[2] = y1;
			paramsArray[3] = x2;
			paramsArray[4] = y2;
			paramsArray[5] = System.Reflection.Missing.Value;
			paramsArray[6] = System.Reflection.Missing.Value;

			System.Reflection.MethodInfo methodAddPrimitive5 = typeof(FlWizCOMLib.IWizCtl2).GetMethod("AddPrimitive");
			methodAddPrimitive5.Invoke(ocx, paramsArray);
		}

		public virtual void AddPrimitive(FlWizCOMLib.PrimitiveType primType, object x1, object y1, object x2,
			object y2, object primData, object options)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("AddPrimitive", ActiveXInvokeKind.MethodInvoke);
			}
			// The direct call used when the caller supplies every argument, including data and
			// options.
			ocx.AddPrimitive(primType, x1, y1, x2, y2, primData, options);

		}

		public virtual object GetObjectState(string id)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("GetObjectState", ActiveXInvokeKind.MethodInvoke);
			}
			return ocx.GetObjectState(id);
		}

		/// <summary>
		/// The handler object is handed to the control as given; this wrapper does not keep a
		/// reference to it.
		/// </summary>
		public virtual void SetEventHandler(object handler)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("SetEventHandler", ActiveXInvokeKind.MethodInvoke);
			}
			ocx.SetEventHandler(handler);

		}

		public virtual void Display()
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("Display", ActiveXInvokeKind.MethodInvoke);
			}
			ocx.Display();

		}

		public virtual void FireClick(string id)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("FireClick", ActiveXInvokeKind.MethodInvoke);
			}
			ocx.FireClick(id);

		}
		
		public virtual object GetProperty(string name)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("GetProperty", ActiveXInvokeKind.MethodInvoke);
			}
			return ocx.GetProperty(name);
		}

		public virtual bool SetProperty(string name, object value)
		{
			if (ocx == null)
			{
				throw new AxHost.InvalidActiveXStateException("SetProperty", ActiveXInvokeKind.MethodInvoke);
			}
			return ocx.SetProperty(name, value);
		}

		/// <summary>
		/// Subscribers are attached to the backing field PadEventEvent, which RaiseOnPadEvent reads
		/// when the control fires.
		/// </summary>
		public event _IWizCtlEvents_PadEventEventHandler PadEvent
		{
			add
			{
				// Due to the way that events work in the runtime, we need a thread safe
				// way to add the events.  This loop will insure thread safety.
				_IWizCtlEvents_PadEventEventHandler handler = PadEventEvent;
				_IWizCtlEvents_PadEventEventHandler prev, newHandler;

				do
				{
					// Example: threads A and B both read the same list L; A combines L+a and its
					// CompareExchange stores it and returns L, so A stops; B's CompareExchange
					// then returns L+a, not L, so B loops and combines L+a+b.
					prev = handler;
					newHandler = (_IWizCtlEvents_PadEventEventHandler)System.Delegate.Combine(prev, value);
					// CompareExchange writes newHandler only if the field still equals prev, and
					// it always returns the value it found, which the loop test compares with
					// prev.
					handler = System.Threading.Interlocked.CompareExchange(ref PadEventEvent, newHandler, prev);
				} while (handler != prev);

			}
			remove
			{
				// Due to the way that events work in the runtime, we need a thread safe
				// way to remove the events.  This loop will insure thread safety.
				_IWizCtlEvents_PadEventEventHandler handler = PadEventEvent;
				_IWizCtlEvents_PadEventEventHandler prev, newHandler;

				do
				{
					prev = handler;
					// Removing the last subscriber makes Delegate.Remove return null, which leaves
					// the field null so RaiseOnPadEvent skips the call.
					newHandler = (_IWizCtlEvents_PadEventEventHandler)System.Delegate.Remove(prev, value);
					handler = System.Threading.Interlocked.CompareExchange(ref PadEventEvent, newHandler, prev);
				} while (handler != prev);

			}
		}

		// Wrapper methods for generating .NET events

		internal void RaiseOnPadEvent(object sender, _IWizCtlEvents_PadEventEvent e)
		{
			// Copy the delegate to a local variable to prevent subtle race
			// conditions in the delegate invocation list.
			_IWizCtlEvents_PadEventEventHandler handler = PadEventEvent;

			// The local copy is null when there are no subscribers, so the control's events are
			// ignored in that case.
			if (handler != null)
			{
				handler(sender, e);
			}
		}

	} // End of AxWizCtl

	/// <summary>
	/// Public fields carry the three values passed by the control to its callback, unchanged.
	/// </summary>
	public class _IWizCtlEvents_PadEventEvent
	{
		// Parameter(s)
		public object wizCtl;
		public string id;
		public object eventType;
		
		public _IWizCtlEvents_PadEventEvent(object wizCtl, string id, object eventType)
		{
			this.wizCtl = wizCtl;
			this.id = id;
			this.eventType = eventType;
		}
	}

	/// <summary>
	/// With no class interface generated, COM sees this object only through _IWizCtlEvents, the
	/// interface the connection point asks for.
	/// </summary>
	[ClassInterface(ClassInterfaceType.None)]
	public class AxWizCtlEventMulticaster : FlWizCOMLib._IWizCtlEvents
	{
		/// <summary>
		/// Set once in the constructor; every callback is routed to this control.
		/// </summary>
		private AxWizCtl parent;

		public AxWizCtlEventMulticaster(AxWizCtl parent)
		{
			this.parent = parent;
		}

		// Wrapper methods

		public virtual void PadEvent(object wizCtl, string id, object eventType)
		{
			// The sender passed on is the AxWizCtl that owns the sink, while the control's own
			// wizCtl argument is placed in the event object.
			parent.RaiseOnPadEvent(parent, new _IWizCtlEvents_PadEventEvent(wizCtl, id, eventType));
		}
	}

	// Handles the corresponding events
	public delegate void _IWizCtlEvents_PadEventEventHandler(object sender, _IWizCtlEvents_PadEventEvent e);
} // End of namespace AxFlWizCOMLib
