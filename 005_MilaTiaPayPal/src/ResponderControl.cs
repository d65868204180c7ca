using System;
using System.Collections.Specialized;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.CompilerServices;
using System.Security.Permissions;
using System.Web;
using System.Web.Configuration;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.VisualBasic.CompilerServices;

namespace MilaTia.PayPal
{
	[AspNetHostingPermission(SecurityAction.Demand, Level = AspNetHostingPermissionLevel.Minimal), AspNetHostingPermission(SecurityAction.InheritanceDemand, Level = AspNetHostingPermissionLevel.Minimal), ToolboxData("<{0}:ResponderControl runat=\"server\"> </{0}:ResponderControl>"), CLSCompliant(true)]
	public sealed class ResponderControl : CompositeControl
	{
		private ResponderControl.PaymentVerifiedEventHandler PaymentVerifiedEvent;
		
		private ResponderControl.PaymentErrorEventHandler PaymentErrorEvent;
		
		private ResponderControl.HttpErrorEventHandler HttpErrorEvent;
		
		public new int Width
		{
			get
			{
				return checked((int)Math.Round(base.Width.Value));
			}
		}
		
		public new int Height
		{
			get
			{
				return checked((int)Math.Round(base.Height.Value));
			}
		}
		
		public event ResponderControl.PaymentVerifiedEventHandler PaymentVerified
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PaymentVerifiedEvent += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PaymentVerifiedEvent -= value;
			}
		}
		
		public delegate void PaymentVerifiedEventHandler(string orderNumber, float value, string emailAddress, NameValueCollection payPalData);
		
		public event ResponderControl.PaymentErrorEventHandler PaymentError
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.PaymentErrorEvent += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.PaymentErrorEvent -= value;
			}
		}
		
		public delegate void PaymentErrorEventHandler(string orderNumber, string payPalResponse);
		
		public event ResponderControl.HttpErrorEventHandler HttpError
		{
			[MethodImpl(MethodImplOptions.Synchronized)]
			add
			{
				this.HttpErrorEvent += value;
			}
			[MethodImpl(MethodImplOptions.Synchronized)]
			remove
			{
				this.HttpErrorEvent -= value;
			}
		}
		
		public delegate void HttpErrorEventHandler(string orderNumber, HttpStatusCode statusCode);
		
		protected override void OnInit(EventArgs e)
		{
			base.OnInit(e);
			HttpWebRequest httpWebRequest = null;
			HttpWebResponse httpWebResponse = null;
			string text = base.Page.Request.Form["item_number"];
			string text2 = WebConfigurationManager.AppSettings["PayPalUrl"];
			if (text2 == null || text2.Length == 0)
			{
				text2 = "https://www.paypal.com/cgi-bin/webscr";
			}
			else
			{
				text2 += "/cgi-bin/webscr";
			}
			httpWebRequest = (HttpWebRequest)WebRequest.Create(text2);
			httpWebRequest.Method = "POST";
			httpWebRequest.ContentType = "application/x-www-form-urlencoded";
			NameValueCollection form = base.Page.Request.Form;
			string text3 = string.Join("&", form.AllKeys.SelectMany(key => form.GetValues(key).Select(value => HttpUtility.UrlEncode(key) + "=" + HttpUtility.UrlEncode(value)))) + "&cmd=_notify-validate";
			httpWebRequest.ContentLength = (long)text3.Length;
			StreamWriter streamWriter = new StreamWriter(httpWebRequest.GetRequestStream());
			streamWriter.Write(text3);
			streamWriter.Close();
			try
			{
				httpWebResponse = (HttpWebResponse)httpWebRequest.GetResponse();
			}
			catch (WebException ex) when (ex.Response is HttpWebResponse)
			{
				// An error status throws; its response goes on to the HttpError branch below.
				httpWebResponse = (HttpWebResponse)ex.Response;
			}
			if (httpWebResponse.StatusCode == HttpStatusCode.OK)
			{
				StreamReader streamReader = new StreamReader(httpWebResponse.GetResponseStream());
				string text4 = streamReader.ReadToEnd();
				streamReader.Close();
				string text5 = text4;
				if (Operators.CompareString(text5, "VERIFIED", false) == 0)
				{
					if (Operators.CompareString((base.Page.Request.Form["payment_status"] ?? "").ToUpper(), "COMPLETED", false) == 0)
					{
						ResponderControl.PaymentVerifiedEventHandler paymentVerifiedEvent = this.PaymentVerifiedEvent;
						if (paymentVerifiedEvent != null)
						{
							paymentVerifiedEvent(text, Convert.ToSingle(base.Page.Request.Form["mc_gross"], CultureInfo.InvariantCulture), base.Page.Request.Form["receiver_email"], base.Page.Request.Form);
						}
					}
				}
				else
				{
					ResponderControl.PaymentErrorEventHandler paymentErrorEvent = this.PaymentErrorEvent;
					if (paymentErrorEvent != null)
					{
						paymentErrorEvent(text, text4);
					}
				}
			}
			else
			{
				ResponderControl.HttpErrorEventHandler httpErrorEvent = this.HttpErrorEvent;
				if (httpErrorEvent != null)
				{
					httpErrorEvent(text, httpWebResponse.StatusCode);
				}
			}
		}
		
		protected override void CreateChildControls()
		{
			this.Controls.Clear();
			if (base.DesignMode)
			{
				Label label = new Label();
				label.Text = "PayPal Responder Control";
				this.Controls.Add(label);
			}
		}
	}
}
