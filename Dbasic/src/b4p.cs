/*
 * Downloads tide predictions for a chosen site from a web service, then shows them in a Windows
 * Forms program. The program shows a graph image that can be paged in 240-pixel screens, lists of
 * the predicted entries, a scrolling banner, and a moon-age picture for a selected tide time. Main
 * builds one b4p instance. Its constructor registers every sub in htSubs, builds the forms and
 * controls in initialize, sets the script variables in _globals, runs _app_start, and then enters
 * the message loop. Script state lives in var_ string fields written and parsed with the en-US
 * culture, where an empty string counts as 0. Settings and the last table go to ini files beside
 * the program, and a registration value goes to the registry.
 */
using System;
		using System.IO;
		using System.Collections;
		using System.Drawing;
		using System.Reflection;
		using System.Windows.Forms;
		using System.Data;
		using System.Threading;
		using Dbasic.EnhancedControls;
		using System.Globalization;
		namespace Dbasic
		{
			/// <summary>
			/// Each script sub below returns a string, catches its own exceptions and reports them
			/// through ShowError with its own name. An error inside one sub therefore never reaches
			/// the caller as an exception.
			/// </summary>
			public class b4p
			{
				/// <summary>
				/// Every numeric string in the script fields is formatted and parsed with this
				/// fixed culture, so a value such as "3.5" keeps its decimal point whatever the
				/// device locale is. The second constructor argument turns off user overrides of
				/// the culture settings.
				/// </summary>
				public static CultureInfo cul = new CultureInfo("en-US",false);
				public CaseInsensitiveComparer caseNotCompare;
				public Comparer caseCompare;
				public CCompareNumbers numbersCompare;
				/// <summary>
				/// Created in the constructor with this instance, before initialize, because
				/// initialize and the subs call it for bitmaps, substrings, shell launches and date
				/// parsing.
				/// </summary>
				private Other Other; 
				/// <summary>
				/// When set, ShowError, the exit menu and the ini-load failure path close this
				/// form. Otherwise _mnuexit_click and _loadinifile call CloseProgram directly.
				/// </summary>
				public CEnhancedForm mainForm=null;
				/// <summary>
				/// The constructor starts the message loop on this form only if it is non-null, and
				/// CloseProgram sets it back to null.
				/// </summary>
				public CEnhancedForm shownForm=null;
				public Color transColor = Color.Violet;
				public SolidBrush foreBrush = new SolidBrush(Color.Violet);
				public CEnhancedObject CEnhancedObject=null;
				public string dateFormat;
				public string timeFormat;
				public string b4pdir;
				/// <summary>
				/// Set once the program is shutting down. After that, ShowError returns true at
				/// once without showing a dialog.
				/// </summary>
				public bool quitFlag=false;
				/// <summary>
				/// Maps each sub name to a delegate of type del0 to del3, chosen by the sub's
				/// number of string arguments. It is filled in initialize before any sub runs.
				/// </summary>
				public Hashtable htSubs = new Hashtable();
				/// <summary>
				/// Maps control and helper names to their objects. ShowError scans it for running
				/// timers, and CloseProgram disposes every entry. Hashtable.Add throws on a
				/// duplicate key, so each helper is re-created with Remove followed by Add.
				/// </summary>
				public Hashtable htControls = new Hashtable();
				public System.Text.ASCIIEncoding ae=new System.Text.ASCIIEncoding();
				public string sender="";
				/// <summary>
				/// Holds the open streams under short keys such as "c1" and "p1". Hashtable.Add
				/// throws if a key is still present, so every use closes and removes its key before
				/// the next stream is opened under the same key.
				/// </summary>
				public Hashtable htStreams = new Hashtable();
				/// <summary>
				/// The command-line arguments, stored by the constructor.
				/// </summary>
				private string[] var_args;
				/// <summary>
				/// Holds the string "true" or "false" rather than a bool. Device and desktop
				/// branches compare it, lower-cased, with bool.TrueString lower-cased.
				/// </summary>
				private string cPPC;
				/// <summary>
				/// The thread that ran the constructor, which is also the thread running the
				/// message loop.
				/// </summary>
				public Thread tdRunning;
				/// <summary>
				/// Set by the catch blocks of _imgbuttconnect_click and _loadinifile just before
				/// they re-enter their method on the retry path.
				/// </summary>
				public Exception lastError;
				/// <summary>
				/// Shared by both retry paths. _imgbuttconnect_click stores 6 locals and
				/// _loadinifile stores 10, and each reads back the same count it wrote.
				/// </summary>
				private string[] localVars=null;
				private Random rnd = new Random();
				/// <summary>
				/// The constructor does all the work, including the message loop. Main returns only
				/// after that loop ends or setup fails.
				/// </summary>
				static void Main( string[] args )
				{
					new b4p(args);
				}

				/// <summary>
				/// Attaches a named sub to an event of the object stored under name in htControls.
				/// Controls of type IEnhancedControl take the event themselves, and any other
				/// object goes through CEnhancedObject.
				/// </summary>
				private void AddRuntimeEvent(string name,string eventName,string subName)
				{
					if (htControls[name] is IEnhancedControl)
						((IEnhancedControl)htControls[name]).AddRunTimeEvent(eventName,subName);
					else
						CEnhancedObject.AddRunTimeEvent(htControls[name],name,eventName,subName);
				}
				
				/// <summary>
				/// Treats "" and "0" as equal, because the string-based numbers here use both for
				/// zero. Otherwise it compares strings exactly.
				/// </summary>
				public bool CompareEqual(string lSide,string rSide)
				{
					if (((lSide == "" && rSide == "0") 
						|| (lSide == "0" && rSide == ""  ))) 
						return true;
					else
						return lSide == rSide;
				}
				/// <summary>
				/// Returns true when the program is quitting. Timers that were running are stopped
				/// while the dialog is up and restarted only if the user chooses to continue, so
				/// ticks do not pile up more error dialogs.
				/// </summary>
				public bool ShowError(Exception ex,string subName)
				{
					// Restores the default cursor first, so a wait cursor left by a download is
					// not shown behind the error dialog.
					Cursor.Current = Cursors.Default;
					
					// During shutdown, no dialog is shown and the caller is told the program is
					// quitting.
					if (quitFlag)
						return true;
					// Only timers that are enabled at this moment are recorded, so timers that
					// were already stopped stay stopped after the dialog.
					ArrayList enabledTimers = new ArrayList();
					foreach (DictionaryEntry te in htControls)
					{
						object to=te.Value;
						if (to is System.Windows.Forms.Timer)
							if (((System.Windows.Forms.Timer)to).Enabled)
							{
								((System.Windows.Forms.Timer)to).Enabled=false;
								enabledTimers.Add(to);
							}
					}
					// Answering No sets quitFlag and closes mainForm when it exists. The method
					// returns true in that case and false when the user continues.
					if (MessageBox.Show("An error occurred on sub "+subName+".\r\n\r\n" + ex.Message+ "\r\nContinue?", "Basic4ppc", MessageBoxButtons.YesNo, MessageBoxIcon.Stop , MessageBoxDefaultButton.Button1) == DialogResult.No)
					{
						quitFlag=true;
						if (mainForm != null) mainForm.Close();
						return true;
					}
					// Restarts exactly the timers that this call disabled, and no others.
					foreach (System.Windows.Forms.Timer t in enabledTimers)
						t.Enabled =true;
					return false;
				}

				/// <summary>
				/// Tear-down order: open streams are closed before controls are disposed. Forms
				/// other than mainForm are closed, and dispose errors are ignored so one bad
				/// control does not stop the rest.
				/// </summary>
				public void CloseProgram()
				{
					// Setting the flag first makes any ShowError raised during the teardown below
					// return at once, without a dialog.
					quitFlag=true;
					shownForm=null;
					// Empties the object table on CEnhancedObject to which each helper object was
					// added as it was created.
					if (CEnhancedObject.htShemotAzamim!=null) CEnhancedObject.htShemotAzamim.Clear();
					foreach (DictionaryEntry de in htStreams)
					{
						((IStream)de.Value).Close();
					}
					htStreams.Clear();
					object toDel;
					foreach (DictionaryEntry de in htControls)
					{
						toDel=de.Value;
						// The main form is left open here. Timers are stopped before disposal so
						// no tick fires on a disposed object.
						if (toDel is CEnhancedForm && toDel != mainForm)
							((CEnhancedForm)toDel).Close();
						else if (toDel is System.Windows.Forms.Timer)
                        {
							((System.Windows.Forms.Timer)toDel).Enabled = false;
                        }
						try 
						{
							// A null entry or one that is not IDisposable, such as the _ilphase
							// ArrayList, is skipped.
							if (toDel !=null && toDel is IDisposable)
								((IDisposable)toDel).Dispose();
						}
						catch {}
						
						
					}
					// The table is emptied after the loop, because a Hashtable cannot be changed
					// while it is being enumerated.
					htControls.Clear();
					GC.Collect();
					Cursor.Current = Cursors.Default;
				}

		/// <summary>
		/// Runs the whole program. It sets defaults, creates CEnhancedObject and Other before
		/// initialize needs them, derives the program folder, and then runs the startup subs in a
		/// fixed order.
		/// </summary>
		public b4p(string[] args)
		{
			try
			{
				var_args=args;
				CEnhancedObject=new CEnhancedObject(this);
				this.Other = new Other(this);
				// Default formats. _gettimezone and _lstlarge_selectionchanged replace these with
				// their own formats before they parse or format.
				this.dateFormat = "MM/dd/yyyy";
				this.timeFormat = "HH:mm";
				this.tdRunning = Thread.CurrentThread;
				// CodeBase is a URI string, so the directory found here may still start with the
				// "file:" scheme handled below.
				this.b4pdir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase);
				this.cPPC="true";
				
				// A CodeBase beginning with a file scheme is stripped to a plain path. Outside
				// Windows CE this also switches to desktop mode (cPPC "false").
				if (b4pdir.StartsWith("file:"))
				{
					// Example: on Windows, "file:\C:\app" loses "file:" and its leading slashes
					// and becomes "C:\app". Where the separator is '/', one leading "/" is put
					// back, so "file:/home/x" becomes "/home/x".
					this.b4pdir = (Path.DirectorySeparatorChar == '/' ? "/" : "") + b4pdir.Substring(5).TrimStart('\\', '/');
					if (Environment.OSVersion.Platform != PlatformID.WinCE) cPPC="false";
				}

				// Subs and controls must exist before _globals and _app_start touch them.
				initialize();
				_globals();
				
				_app_start();
				
				// The message loop only runs when some form has become the shown form.
				if (shownForm != null) System.Windows.Forms.Application.Run(shownForm);
			}
			catch (Exception thrownException)
			{
				// Each sub catches its own errors, so this catches only failures in code outside
				// them, such as building the controls in initialize or starting the message loop.
				MessageBox.Show("Error loading program.\n" + thrownException.Message, "Basic4ppc", MessageBoxButtons.OK, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1);
			}
		}
		
		
	

		
		/// <summary>
		/// Sets the starting value of every script variable as a string. Numbers are written with a
		/// point. var_rad is degrees per radian, and var_pi2 is the full circle that _pai wraps by.
		/// </summary>
		private string _globals()
		{
			try
			{
						// "false" or "true" in string form is how the subs keep their flags. The
						// flags are later parsed with bool.Parse or compared as lower-case text.
						var_loadedfile="false";
						var_backlight="false";
						var_hasdata="false";
						var_rad="57.2957795130824";
						var_pi="3.14159265358979";
						var_pi2="6.28318530717958";
						var_imgleft="0";
						// The graph height sent as gy in _getgraphurl. The graph width is computed
						// at download time from the day range.
						var_imgheight="180";
						var_ticker="true";
						var_unit="meters";
						var_site="";
						var_sitenum="0";
						var_lon="0";
						var_lat="0";
						// Starts as empty string arrays. The download replaces var_data with the
						// split table lines, and _downloadfile puts a byte buffer into var_buffer.
						var_data=new string[0];
						var_buffer=new string[0];
						// The expected registration value and the registry subkey. _registration
						// compares against the first, and _mnuregister_click and _registerpath
						// write under the second.
						var_honyaku="REGISTRATION-KEY";
						var_regkey=@"Software\ZalroVia\Shio";
						var_banner="";
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_globals");
				return "";
			}
		}
		/// <summary>
		/// Shows the reminder once per 60-second interval. The timer is paused while the message is
		/// open, so reminders do not stack.
		/// </summary>
		private string _timerreg_tick()
		{
			try
			{
						// The expression evaluates to false: "false" does not equal "true". So the
						// reminder timer is stopped while the message box is open. The same
						// pattern on the restart line yields true.
						_timerreg.Enabled=false.ToString().ToLower(cul ).ToString() == bool.TrueString.ToLower(cul);
						MessageBox.Show("Please register Shio"+"\r\n"+"http://www.maker.example/pocket/shio.html"," Unregistered Software", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1);
						_timerreg.Enabled=true.ToString().ToLower(cul ).ToString() == bool.TrueString.ToLower(cul);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_timerreg_tick");
				return "";
			}
		}
		/// <summary>
		/// On the device, a simpler map query is used; the desktop build uses the full query with
		/// the zoom level.
		/// </summary>
		private string _mnushowgoogle_click()
		{
			try
			{
						if ((cPPC.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))
						{
							// The latitude and longitude are joined by "%2C", an encoded comma.
							// Both come from _getcoordinates, and the menu item is enabled only
							// after data or an ini file supplied them.
							Other.Shell(var_browser, ("http://maps.google.com/maps?f=q&output=html&zoom=3&q="+var_lat+"%2C"+var_lon));
						}
						else
						{
							Other.Shell(var_browser, ("http://maps.google.com/?q="+var_lat+"%2C"+var_lon+"&iwloc=addr&ie=UTF8&om=&z=15&ll="+var_lat+"%2C"+var_lon));
						}
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnushowgoogle_click");
				return "";
			}
		}
		/// <summary>
		/// Downloads the graph and the table for the current settings, fills both lists, the banner
		/// and the coordinates, and enables the paging buttons. The locals a to f are what the
		/// retry path saves, and f is also the loop index.
		/// </summary>
		private string _imgbuttconnect_click()
		{
			string a="";
			string b="";
			string c="";
			string d="";
			string e="";
			string f="";
			// The error level. While it is 0, a failure is reported normally through ShowError.
			// Once it is 1, a failure leads to the single retry that shows the connection message.
			int el = 0;
			try
			{
					// Second entry after a caught failure. The catch block stored the locals and
					// called this method again with err set to el. With el 1, the user gets the
					// connection message and the method ends, so the retry happens only once.
					if (err_imgbuttconnect_click > 0)
					{
						f=localVars[5];
						e=localVars[4];
						d=localVars[3];
						c=localVars[2];
						b=localVars[1];
						a=localVars[0];
						if (err_imgbuttconnect_click == 1)
						{
							err_imgbuttconnect_click = 0;
							// bool.Parse of "false" picks the default cursor, which ends the wait
							// cursor set for the download.
							Cursor.Current = bool.Parse("false".ToLower(cul)) ? Cursors.WaitCursor : Cursors.Default;
							MessageBox.Show("Connection error or device is offline.", " Shio", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
							// The banner timer is restored to the ticker setting, because it was
							// stopped when the download began.
							_timerbanner.Enabled = bool.Parse(var_ticker.ToLower(cul));
							return "";
						}
					}
					// Shows the wait cursor. The same parse pattern is used below to pick the
					// default cursor again.
					Cursor.Current = bool.Parse("true".ToLower(cul)) ? Cursors.WaitCursor : Cursors.Default;
					// Draws the idle picture at a fixed 240 by 180 size over any older graph
					// before the network work starts.
					_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("idle.jpg")), 0, 7, 240, 180);
					// Marked as having no data, so a failed download does not let _saveinifile
					// rewrite lastdata.ini with a partial table.
					var_hasdata = "false";
					_timerbanner.Enabled = bool.Parse("false".ToLower(cul));
					_labban.Text = " " + ("Connecting to the internet...");
					// Lets the form repaint the idle image and the "Connecting" text before the
					// blocking download starts.
					Application.DoEvents();
					// Failures before this point go to ShowError. Failures after it go through the
					// retry path in the catch block.
					el = 1;
					// The day range as a string. It goes into both request URLs and into the width
					// calculation below.
					var_glen = _numglen.Value.ToString(cul);
					// Graph width in pixels, 240 per day of range. Example: 3 days gives 720. The
					// paging code relies on this multiple of 240.
					var_imgwidth = ((var_glen == "" ? 0d : double.Parse(var_glen, cul)) * 240d).ToString(cul);
					// The new graph is shown from its start, so paging wraps within its width.
					var_imgleft = "0";
					// The chosen start date is kept as a tick count string. The URL builders turn
					// it back into a DateTime to read the year, month and day.
					var_cdate = _calendar.Value.Ticks.ToString(cul);
					// Each helper object is replaced with a fresh instance. It is removed and
					// re-added in htControls, and added to the CEnhancedObject table only when it
					// is not there yet.
					htControls.Remove("_response");
					_response = new HTTP.WebResponse();
					htControls.Add("_response",_response);
					if (!CEnhancedObject.htShemotAzamim.Contains(_response))
						CEnhancedObject.htShemotAzamim.Add(_response,"_response");
					htControls.Remove("_request");
					_request = new HTTP.WebRequest(_getgraphurl());
					htControls.Add("_request",_request);
					if (!CEnhancedObject.htShemotAzamim.Contains(_request))
						CEnhancedObject.htShemotAzamim.Add(_request,"_request");
					// 60000 ms, a one-minute limit for the graph page request.
					_request.TimeOut = 60000;
					_response.Value = _request.GetResponse();
					var_ht = _response.GetString();
					// After the HTML is read, the response is closed before the image download
					// opens its own request and response.
					_response.Close();
					// Pulls the image path out of the HTML, between '<img src="' and '" alt='. The
					// result is relative, so the server base is prefixed on the next line.
					var_png = _splitdata(var_ht, @"<img src=" + (('"'+"") + ""), (('"'+"") + "" + ' ' + "" + "alt=" + (('"'+"") + "")));
					var_png = "http://tbone.biol.sc.edu/tide/" + var_png;
					// The page text is no longer needed once the image path has been taken out of
					// it.
					var_ht = "";
					// _downloadfile catches and reports its own errors, so a failed image download
					// shows ShowError rather than going through this method's retry path.
					_downloadfile("tide.png", var_png);
					// The graph is drawn at its natural size, at the start offset var_imgleft,
					// which was set to 0 above.
					_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("tide.png")), (int)(var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul)), 7);
					// Both lists are emptied before they are refilled, so entries from an earlier
					// download do not remain.
					_lstsmall.Items.Clear();
					_lstlarge.Items.Clear();
					htControls.Remove("_request");
					// A new request is created for the table, but _response is the object
					// _downloadfile created last, and it is reused here for the table.
					_request = new HTTP.WebRequest(_gettableurl());
					htControls.Add("_request",_request);
					if (!CEnhancedObject.htShemotAzamim.Contains(_request))
						CEnhancedObject.htShemotAzamim.Add(_request,"_request");
					_request.ContentType = "text/plain";
					_response.Value = _request.GetResponse();
					var_tb = _response.GetString();
					_response.Close();
					// Keeps only the preformatted table that follows the font tag, up to the
					// closing pre tag.
					var_tb = _splitdata(var_tb, "<font size='+0'>", "</pre>");
					// Single LF endings become CRLF so the Split below, on both CR and LF, can cut
					// lines.
					var_tb = var_tb.Replace((('\n'+"") + "") + "", "" + ("\r" + "\n") + "");
					var_tb = var_tb.Replace("<pre>", "");
					var_tb = var_tb.Replace("<h2>", "");
					// Each closing heading tag becomes a line break, so the heading text ends up
					// as its own list line.
					var_tb = var_tb.Replace("</h2>", "" + ("\r" + "\n") + "");
					// Replaces the mis-encoded mark in front of N, S, E and W with a degree sign.
					// _getcoordinates later strips exactly three characters ("° N").
					var_tb = var_tb.Replace("ｰ N", (('°'+"") + "" + ' ' + "" + "N"));
					var_tb = var_tb.Replace("ｰ S", (('°'+"") + "" + ' ' + "" + "S"));
					var_tb = var_tb.Replace("ｰ E", (('°'+"") + "" + ' ' + "" + "E"));
					var_tb = var_tb.Replace("ｰ W", (('°'+"") + "" + ' ' + "" + "W"));
					// Shortens the unit in the listed lines.
					var_tb = var_tb.Replace("meters", "m");
					// Splitting on the characters CR and LF separately leaves empty entries
					// between them. The loop below skips the empty ones.
					var_data = var_tb.Split("\r\n".ToCharArray());
					var_tb = "";
					var_banner = "";
					// f holds the loop index as a string, because the loop below writes it back on
					// every step. That lets the retry path save it with the other locals.
					f = "0";
					{
						// The last index. Split always returns at least one element, so an empty
						// table gives one empty line, which the loop skips.
						double _st8  = ((Array)var_data).GetLength(0) - 1d;
						for (double _ii8 = double.Parse(f, cul); _ii8 <= _st8; f = (_ii8 = _ii8 + (1d)).ToString(cul))
						{
							c = ((string[])var_data)[(int)(f == "" ? 0d : double.Parse(f, cul))];
							// The empty entries left between CR and LF are skipped here, so they
							// reach neither list nor the banner.
							if (!CompareEqual((c == null ? "" : c),""))
							{
								d = ((string[])var_data)[(int)(f == "" ? 0d : double.Parse(f, cul))];
								_lstsmall.Items.Add((d == null ? "" : d));
								a = ((string[])var_data)[(int)(f == "" ? 0d : double.Parse(f, cul))];
								// Only lines containing ":", which are the timed high and low
								// entries, go to the detail list. All non-empty lines go to the
								// small list and the banner.
								if ((((a == null ? "" : a)).IndexOf(":", 0).ToString(cul) != (-1d).ToString(cul)))
								{
									e = ((string[])var_data)[(int)(f == "" ? 0d : double.Parse(f, cul))];
									_lstlarge.Items.Add((e == null ? "" : e));
								}
								b = ((string[])var_data)[(int)(f == "" ? 0d : double.Parse(f, cul))];
								// Each entry is padded with four spaces on each side and ends with
								// "|". Example: "A" adds "    A    |" to the banner.
								var_banner = ((var_banner)+(' '+"")+(' '+"")+(' '+"")+(' '+"")+(b == null ? "" : b)+(' '+"")+(' '+"")+(' '+"")+(' '+"")+"|");
							}
						}
					}
					// Reads the coordinates from line 3 of _lstsmall, so the list has to be filled
					// first.
					_getcoordinates();
					// The default cursor is restored and var_hasdata becomes "true". The four
					// controls that need data are then enabled from that value.
					Cursor.Current = bool.Parse("false".ToLower(cul)) ? Cursors.WaitCursor : Cursors.Default;
					var_hasdata = "true";
					_buttprev.Enabled = bool.Parse(var_hasdata.ToLower(cul));
					_buttnext.Enabled = bool.Parse(var_hasdata.ToLower(cul));
					_butttoday.Enabled = bool.Parse(var_hasdata.ToLower(cul));
					_mnushowgoogle.Enabled = bool.Parse(var_hasdata.ToLower(cul));
					_timerbanner.Enabled = bool.Parse(var_ticker.ToLower(cul));
				return ("");
			}
			catch (Exception ex)
			{
				// Saves the locals and recurses once with the error flag set. That branch clears
				// the flag, so no further recursion follows.
				if (el > 0)
				{
					this.lastError=ex;
					this.err_imgbuttconnect_click = el;
					this.localVars = new string[] {a,b,c,d,e,f};
					return _imgbuttconnect_click();
				}
				else
					ShowError(ex,"_imgbuttconnect_click");
				return "";
			}
		}
			/// <summary>
			/// The retry level for _imgbuttconnect_click. It is 0 normally, set to el by the catch
			/// block, and cleared by the re-entered call before it shows its message.
			/// </summary>
			int err_imgbuttconnect_click=0;
		
		private string _mnuticker_click()
		{
			try
			{
						// Flips the ticker flag as a string. Example: "true" becomes "false". The
						// next three lines make the banner's visibility, the menu check and the
						// timer follow the new value.
						var_ticker=(!((var_ticker.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))).ToString().ToLower(cul );
						_labban.Visible=bool.Parse(var_ticker.ToLower(cul));
						_mnuticker.Checked=bool.Parse(var_ticker.ToLower(cul));
						_timerbanner.Enabled=bool.Parse(var_ticker.ToLower(cul));
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnuticker_click");
				return "";
			}
		}
		private string _mnuabout_click()
		{
			string a="" ;
			try
			{
						if ((cPPC.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))
						{
							// The first line of the about text differs between device and desktop,
							// chosen by cPPC.
							a="Shio for the Pocket PC"+"\r\n";
						}
						else
						{
							a="Shio for the Desktop"+"\r\n";
						}
						a=a+"Ver 1.01"+"\r\n"+"No liability whatsoever assumed."+"\r\n"+"\r\n"+"John Sample"+"\r\n"+"contact@maker.example"+"\r\n"+"www.maker.example/pocket/"+"\r\n"+"\r\n"+"Basic4PPC Ver 6.30"+"\r\n";
						// The runtime version is read from the hardware helper created in
						// _app_start.
						a=a+".NET Ver "+_hard.NetVersion+"\r\n";
						a=a+"Calculations and graphics"+"\r\n"+"by Jane Sample's XTide Program";
						_lababout.Text=a;
						// a is reused for the disclaimer, which goes to the second label.
						a="Do not use this program as a basis for any decisions that could result in harm to people, other organisms, or property. Do not rely on these predictions if you need guaranteed results.";
						// Draws the program icon at a fixed position and size on the about form
						// before it is shown.
						_frmabout.drawImage(_frmabout.graphics, Other.GetBitmapFromString(("shio.gif")), 10, 15, 42, 47);
						_labterm.Text=a;
						_frmabout.show();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnuabout_click");
				return "";
			}
		}

		private string _mnuexit_click()
		{
			try
			{
						// Closes the main form when one is set. Otherwise it tears down directly
						// through CloseProgram.
						if (mainForm != null) mainForm.Close(); else CloseProgram();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnuexit_click");
				return "";
			}
		}
		private string _mnuupdatecab_click()
		{
			try
			{
						// Opens the package address in the browser whose path _app_start chose for
						// device or desktop.
						Other.Shell(var_browser, "http://www.maker.example/shio/shio.cab");
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnuupdatecab_click");
				return "";
			}
		}

		private string _getcoordinates()
		{
			string a="";
			string b="";
			string c="";
			string d="";
			string e="";
			string f="";
			try
			{
						// Line 3 is expected to read "<lat>° N, <lon>° W". Example: "32.7800° N"
						// loses its last three characters, leaving 32.78. The sign is negative for
						// S or W.
						var_data = ((Object)_lstsmall.Items[2] + "").Split(",".ToCharArray());
						// Both sign multipliers start at 1, meaning north and east, and become -1
						// only when the hemisphere letter is found in that half.
						var_ns = 1 + "";
						var_ew = 1 + "";
						if ((((c=((string[])var_data)[0]) == null ? "" : c).IndexOf("S", 0)).ToString(cul) != (-1d).ToString(cul))
						{
							var_ns = (-1d).ToString(cul);
						}
						if ((((d=((string[])var_data)[1]) == null ? "" : d).IndexOf("W", 0)).ToString(cul) != (-1d).ToString(cul))
						{
							var_ew = (-1d).ToString(cul);
						}
						// double.Parse with the default number style accepts leading spaces.
						// Example: the half " 117.1500° W" is cut to " 117.1500", parsed to
						// 117.15, then multiplied by -1. If the line has no comma, indexing [1]
						// throws and ShowError reports it.
						var_lat = (double.Parse(Other.SubString(((a=((string[])var_data)[0]) == null ? "" : a),0,(int)(((e=((string[])var_data)[0]) == null ? "" : e).Length - 3d)), cul) * (var_ns == "" ? 0d : double.Parse(var_ns, cul))).ToString(cul);
						var_lon = (double.Parse(Other.SubString(((b=((string[])var_data)[1]) == null ? "" : b),0,(int)(((f=((string[])var_data)[1]) == null ? "" : f).Length - 3d)), cul) * (var_ew == "" ? 0d : double.Parse(var_ew, cul))).ToString(cul);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_getcoordinates");
				return "";
			}
		}
		
		private string _exitprogram()
		{
			string a="";
			try
			{
						// The numeric result 7 is DialogResult.No. In that case the form close is
						// cancelled and nothing is saved.
						a=((int)MessageBox.Show("Sure to close Shio?"," Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)).ToString(cul);
						if (CompareEqual(a,"7"))
						{
							// Tells the main form to stay open. The exit stops here.
							_frmmain.cancelClose = true;
							return "";
						}
						// The path is written to the registry and the settings are saved only when
						// the user confirms.
						_registerpath();
						_saveinifile();
						// After saving, the hardware helper's collect call runs as the last step
						// before the form closes.
						_hard.GCCollect();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_exitprogram");
				return "";
			}
		}
		private string _buttpanel_click()
		{
			try
			{
						// The zone text is copied to var_zt when the panel closes.
						// _lstlarge_selectionchanged uses it to convert local time to universal
						// time.
						var_zt=_txtzt.Text;
						_pansetting.Visible=bool.Parse("false".ToLower(cul));
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_buttpanel_click");
				return "";
			}
		}
		/// <summary>
		/// Returns the text between the first var_b and the next var_e. It returns "" when var_b is
		/// not found, and also when var_b sits at index 0, because the test is &gt; 0. The search
		/// for var_e starts 2 characters after var_b.
		/// </summary>
		private string _splitdata(string var_p,string var_b,string var_e)
		{
			string a="";
			string b="";
			try
			{
						// The position of var_b is kept as a string and parsed again wherever it
						// is used. Example: in "xx<b>hi</b>" with var_b "<b>" and var_e "</b>",
						// var_b is found at 2 and var_e at 7. The substring starts at 2+3=5 with
						// length 7-2-3=2, giving "hi".
						b=var_p.IndexOf(var_b, 0).ToString(cul);
						if ((b == "" ? 0d : double.Parse(b, cul)) > 0d)
						{
							a=var_p.IndexOf(var_e,(int)((b == "" ? 0d : double.Parse(b, cul))+2d)).ToString(cul);
							return Other.SubString(var_p,(int)((b == "" ? 0d : double.Parse(b, cul))+var_b.Length),(int)((a == "" ? 0d : double.Parse(a, cul))-(b == "" ? 0d : double.Parse(b, cul))-var_b.Length));
						}
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_splitdata");
				return "";
			}
		}
		private string _getgraphurl()
		{
			try
			{
						// Builds the graph request from the current width, height, day range,
						// units, encoded site and the start date rebuilt from var_cdate ticks. The
						// start time is fixed at midnight, and the colors are fixed.
						return ("http://tbone.biol.sc.edu/tide/tideshow.cgi?"+"tplotdir=horiz;"+"type=graph;"+"gx="+var_imgwidth+";"+"gy="+var_imgheight+";"+"caltype=new;"+"interval=00%3A30;"+"glen="+var_glen+";"+"fontsize=%2B0;"+"units="+var_unit+";"+"comment=1;"+"year="+new DateTime((long)(var_cdate == "" ? 0d : double.Parse(var_cdate, cul))).Year.ToString(cul)+";"+"month="+new DateTime((long)(var_cdate == "" ? 0d : double.Parse(var_cdate, cul))).Month.ToString(cul)+";"+"day="+new DateTime((long)(var_cdate == "" ? 0d : double.Parse(var_cdate, cul))).Day.ToString(cul)+";"+"hour=00;"+"min=00;"+"tzone=local;"+"ampm24=24;"+"colortext=black;"+"colordatum=white;"+"colormsl=yellow;"+"colortics=red;"+"colorday=skyblue;"+"colornight=deep-%3Cbr%20%2F%3Eskyblue;"+"colorebb=seagreen;"+"colorflood=blue;"+"site="+var_site+";"+"d_year=;"+"d_month=Jan;"+"d_day=01;"+"d_hour=00;"+"d_min=00");
			}
			catch (Exception ex)
			{
				ShowError(ex,"_getgraphurl");
				return "";
			}
		}
		/// <summary>
		/// Creates the helper objects, checks registration, sets up the device or desktop layout,
		/// loads the site table, shows any saved graph, shows the main form, loads the settings and
		/// reads the moon images. Each step relies on the ones before it.
		/// </summary>
		private string _app_start()
		{
			string a="";
			try
			{
						// Helpers are created with the same Remove, Add and table-entry pattern as
						// the download code, so this sub can run again without a duplicate-key
						// exception.
						htControls.Remove("_reg");
						_reg = new Registry.Registry();
						htControls.Add("_reg",_reg);
						if (!CEnhancedObject.htShemotAzamim.Contains(_reg))
							CEnhancedObject.htShemotAzamim.Add(_reg,"_reg");
						htControls.Remove("_bit");
						_bit = new Bitwise.Bitwise();
						htControls.Add("_bit",_bit);
						if (!CEnhancedObject.htShemotAzamim.Contains(_bit))
							CEnhancedObject.htShemotAzamim.Add(_bit,"_bit");
						htControls.Remove("_input");
						_input = new ControlsExDevice.InputBox();
						htControls.Add("_input",_input);
						if (!CEnhancedObject.htShemotAzamim.Contains(_input))
							CEnhancedObject.htShemotAzamim.Add(_input,"_input");
						// Selects the registry root before _registration reads the Owner value.
						_reg.RootKey(2147483649u);
						_registration();
						htControls.Remove("_hard");
						// The hardware helper is created after _registration, and it must exist
						// before the desktop and about code read from it.
						_hard = new System.Hardware();
						htControls.Add("_hard",_hard);
						if (!CEnhancedObject.htShemotAzamim.Contains(_hard))
							CEnhancedObject.htShemotAzamim.Add(_hard,"_hard");
						_hard.GCCollect();
						// The device layout sets the browser path and shorter control heights, and
						// adds a notify icon whose click is routed to a shared handler on
						// CEnhancedObject.
						if ((cPPC.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))
						{
							var_browser=@"\windows\iexplore.exe";
							_labban.Height=14;
							_calendar.Height=23;
							_lstsmall.Height=70;
							_lstlarge.Height=180;
							htControls.Remove("_ni");
							_ni = new NotifyIconNS.NotifyIcon();
							htControls.Add("_ni",_ni);
							if (!CEnhancedObject.htShemotAzamim.Contains(_ni))
								CEnhancedObject.htShemotAzamim.Add(_ni,"_ni");
							_ni.Click +=new System.EventHandler(CEnhancedObject.MetapelEruim);
							_ni.Add();
						}
						else
						{
							// The backlight and minimize menu items are turned off on the desktop,
							// and a desktop browser path is used.
							_mnubacklight.Enabled = bool.Parse("false".ToLower(cul));
							_mnuminimize.Enabled = bool.Parse("false".ToLower(cul));
							var_browser=@"c:\program files\internet explorer\iexplore.exe";
							_labban.Height=20;
						}
						// Sites are loaded from a semicolon-separated CSV and sorted by their
						// first column.
						_tblsite.LoadCSV("sites.csv",";"[0],bool.Parse("true".ToLower(cul)),bool.Parse("true".ToLower(cul)));
						// The first column is set to 224 pixels within the 240-pixel-wide table.
						_tblsite.TableStyles[0].GridColumnStyles[_tblsite.TableStyles[0].GridColumnStyles[0].MappingName].Width=224;
						_tblsite.dataTable.DefaultView.Sort = _tblsite.TableStyles[0].GridColumnStyles[0].MappingName + " ASC";
						// The idle image is drawn first. When a saved graph exists, the branch
						// below draws that graph over it.
						_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("idle.jpg")), 0, 7, 240, 180);
						// A tide.png left from an earlier run is shown at once, and paging is
						// enabled for it.
						if ((System.IO.File.Exists(Path.Combine(b4pdir,("tide.png"))).ToString().ToLower(cul) == bool.TrueString.ToLower(cul)))
						{
							_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("tide.png")), (int)(var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul)), 7);
							_buttprev.Enabled=bool.Parse("true".ToLower(cul));
							_buttnext.Enabled=bool.Parse("true".ToLower(cul));
							_butttoday.Enabled=bool.Parse("true".ToLower(cul));
						}
						else
						{
							_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("idle.jpg")), 0, 7, 240, 180);
							_buttprev.Enabled=bool.Parse("false".ToLower(cul));
							_buttnext.Enabled=bool.Parse("false".ToLower(cul));
							_butttoday.Enabled=bool.Parse("false".ToLower(cul));
						}
						// The form is shown before the settings are loaded.
						_frmmain.show();
						// The ini file is loaded after the form is shown, so the settings controls
						// exist and can take the values.
						_loadinifile();
						
						// The ticker settings are applied here rather than earlier because
						// var_ticker has just been read from shio.ini.
						_mnuticker.Checked=bool.Parse(var_ticker.ToLower(cul));
						_timerbanner.Enabled=bool.Parse(var_ticker.ToLower(cul));
						_labban.Visible=bool.Parse(var_ticker.ToLower(cul));
						// Reads 30 moon-phase images (0..29) in order from moonslarge.dat into
						// _ilphase. The stream is closed once they are read.
						htStreams.Add("p1",new CStreamRandom(Path.Combine(b4pdir,("moonslarge.dat")),System.IO.FileMode.OpenOrCreate,System.IO.FileAccess.ReadWrite));
						htControls.Remove("_bin");
						// A BinaryFile reader over the open "p1" stream. Each RetrieveImage call
						// below returns the next stored image.
						_bin = new BinaryFile.BinaryFile((System.IO.Stream)htStreams["p1"],bool.Parse("true".ToLower(cul)));
						htControls.Add("_bin",_bin);
						if (!CEnhancedObject.htShemotAzamim.Contains(_bin))
							CEnhancedObject.htShemotAzamim.Add(_bin,"_bin");
						a="0";
						{
							double _st8 = 29d;
							for (double _ii8 = double.Parse(a, cul); _ii8 <= _st8; a = (_ii8 = _ii8 + (1d)).ToString(cul))
							{
								// The images are added in file order, so index n in _ilphase is
								// the picture for moon age n days.
								_ilphase.Add(Other.GetBitmapFromString(_bin.RetrieveImage()));
							}
						}
						// The data file is closed and its key removed once all 30 images are read.
						// The key "p1" is then free again.
						if (htStreams.Contains("p1"))
						{
							((IStream)htStreams["p1"]).Close();
							htStreams.Remove("p1");
							GC.Collect();
						}
						// The minimum is set after the ini value is loaded, so the range control
						// stays between 1 and 21.
						_numglen.Minimum= 1;
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_app_start");
				return "";
			}
		}
		private string _gettimezone()
		{
			try
			{
						// The offset from UTC in hours, written like "zzz" with a point: "+09.00"
						// for +09:00 and "+05.50" for +05:30, which parse as 9 and 5.5 hours.
						// Afterwards the format is put back for other users of timeFormat.
						timeFormat = ("zzz".Replace("M","m")).Replace("S","s").Replace("T","t");
						var_zt=TimeZone.CurrentTimeZone.GetUtcOffset(DateTime.Now).TotalHours.ToString("+00.00;-00.00", cul);
						// Leaves timeFormat as "HH:mm:ss", not the constructor's "HH:mm".
						// _lstlarge_selectionchanged sets its own format before it parses.
						timeFormat = ("HH:mm:ss".Replace("M","m")).Replace("S","s").Replace("T","t");
						return var_zt;
			}
			catch (Exception ex)
			{
				ShowError(ex,"_gettimezone");
				return "";
			}
		}
		private string _frmmain_close()
		{
			try
			{
						// Closing the main form runs the exit confirmation, which can cancel the
						// close.
						_exitprogram();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_frmmain_close");
				return "";
			}
		}
		private string _buttud_click()
		{
			try
			{
						string a="";
						// The item count is compared as the string "0". An empty detail list means
						// nothing has been downloaded or loaded.
						a = _lstlarge.Items.Count + "";
						if ((a+"" == "0"))
						{
							MessageBox.Show("Please download tide prediction data first."," Shio", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
							return "";
						}
						a = _lstlarge.SelectedIndex + "";
						// With no row selected, the first tide is chosen, so the details form
						// always has a date to work with.
						if ((a+"" == (-1d)+""))
						{
							_lstlarge.SelectedIndex=0;
						}
						// Selecting row 0 above raises the selection event. The details form is
						// then shown with the moon picture for that row.
						_frmdetails.show();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_buttud_click");
				return "";
			}
		}
		private string _ni_click()
		{
			try
			{
						// A tap on the notify icon brings the main form back.
						_frmmain.show();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_ni_click");
				return "";
			}
		}
		private string _butttoday_click()
		{
			try
			{
						// Returns the graph to its first screen, the start of the downloaded
						// range, and redraws it at offset 0.
						var_imgleft="0";
						_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("tide.png")), (int)(var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul)), 7);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_butttoday_click");
				return "";
			}
		}
		private string _lstlarge_selectionchanged(string var_index,string var_value)
		{
			string a="";
			string b="";
			try
			{
						// "yyyy-mm-dd" becomes "yyyy-MM-dd" after the m to M replacement. The time
						// format "HH:mm" has no M, S or T, so the replacements leave it as it is.
						dateFormat = "yyyy-mm-dd".ToLower( cul).Replace("m","M");
						timeFormat = ("HH:mm".Replace("M","m")).Replace("S","s").Replace("T","t");
						// List lines are expected to start "yyyy-MM-dd" at position 0. The
						// lower-case m in the format string is raised to M so it means month
						// rather than minute.
						var_d=Other.DateTimeParse(Other.SubString(var_value,0,10),dateFormat).ToString(cul);
						// The time part (characters 12..16, HH:mm) is parsed, and the modulo by a
						// day of ticks (8.64E+11) keeps only the time of day. That way the date
						// the parser fills in does not double the date from characters 0..9.
						b=(Other.DateTimeParse(Other.SubString(var_value,12,5),timeFormat)%8.64E+11).ToString(cul);
						// The date ticks and the time-of-day ticks are added to give one local
						// tick count, which is turned into a Julian Day below.
						b=((var_d == "" ? 0d : double.Parse(var_d, cul))+(b == "" ? 0d : double.Parse(b, cul))).ToString(cul);
						// Converts ticks to a Julian Day. Ticks / 8.64E+11 gives days since
						// 0001-01-01, and 1721425.5 shifts that count to the Julian Day scale. The
						// zone offset in hours, divided by 24, then turns local time into UT.
						// Example: 2000-01-01 00:00 is 730119 days, which gives JD 2451544.5 at
						// zone 0. With var_zt = 9 the result is 2451544.125.
						var_jd=((b == "" ? 0d : double.Parse(b, cul))/8.64E+11+1.7214255E+6-(var_zt == "" ? 0d : double.Parse(var_zt, cul))/24d).ToString(cul);
						// The sun longitude must be computed before the moon, because the moon
						// step subtracts var_l_sun.
						_sunlongitude();
						_moonlongitude();
						// The image index is the whole number of days of moon age, so var_mage
						// must be below 30. _ilphase only has the 30 frames loaded in _app_start.
						_frmdetails.drawImage(_frmdetails.graphics, Other.GetBitmapFromString(_ilphase[(int)Math.Floor(var_mage == "" ? 0d : double.Parse(var_mage, cul))]), 70, 0, 170, 100);
						// a becomes "n2", whose first letter is not 'd', so the age is formatted
						// as a number with two decimals. Example: 14.7654 shows "Moon age:"
						// followed on the next line by "14.77 days".
						_labage.Text="Moon age:"+"\r\n"+((a="N2".ToLower(cul))[0] != 'd' ? (var_mage == "" ? 0d : double.Parse(var_mage, cul)).ToString(a, cul) : ((int)(var_mage == "" ? 0d : double.Parse(var_mage, cul))).ToString(a, cul))+" days";
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_lstlarge_selectionchanged");
				return "";
			}
		}
		private string _moonlongitude()
		{
			string a="";
			try
			{
						// Julian centuries from JD 2451545.0. The 7.4074E-4 day term adds about 64
						// seconds (0.00074074 * 86400). It must stay identical to the same term in
						// _sunlongitude, or the two longitudes drift apart and the moon age
						// shifts.
						a=(((var_jd == "" ? 0d : double.Parse(var_jd, cul))-2.451545E+6+7.4074E-4)/36525d).ToString(cul);
						// Mean lunar longitude in degrees. The periodic terms that follow are
						// added in degrees too, so var_l_moon only becomes radians when it is
						// divided by var_rad at the end.
						var_l_moon=(218.3166+481267.8811*(a == "" ? 0d : double.Parse(a, cul))-0.0015*(a == "" ? 0d : double.Parse(a, cul))*(a == "" ? 0d : double.Parse(a, cul))).ToString(cul);
						// Each cosine argument is in degrees and is divided by var_rad (57.29...)
						// so Math.Cos receives radians.
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+6.2888*Math.Cos((477198.868*(a == "" ? 0d : double.Parse(a, cul))+44.963)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						// Each later term follows the same pattern: a fixed amplitude in degrees
						// times the cosine of a linear function of the century count.
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+1.274*Math.Cos((413335.35*(a == "" ? 0d : double.Parse(a, cul))+10.74)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+0.6583*Math.Cos((890534.22*(a == "" ? 0d : double.Parse(a, cul))+145.7)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+0.2136*Math.Cos((954397.74*(a == "" ? 0d : double.Parse(a, cul))+179.93)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+0.1851*Math.Cos((35999.05*(a == "" ? 0d : double.Parse(a, cul))+87.53)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+0.1144*Math.Cos((966404d*(a == "" ? 0d : double.Parse(a, cul))+276.5)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+0.0588*Math.Cos((63863.5*(a == "" ? 0d : double.Parse(a, cul))+124.2)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						// This is the last and smallest term. The amplitudes fall from 6.2888 to
						// 0.0571 degrees, and the sum stays in degrees until the division on the
						// next step.
						var_l_moon=((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))+0.0571*Math.Cos((377336.3*(a == "" ? 0d : double.Parse(a, cul))+13.2)/(var_rad == "" ? 0d : double.Parse(var_rad, cul)))).ToString(cul);
						// Wraps the moon longitude into the range 0 to 2π radians.
						var_l_moon=_pai(((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))/(var_rad == "" ? 0d : double.Parse(var_rad, cul))).ToString(cul));
						// Elongation of the moon from the sun, in radians, wrapped to 0 to 2π.
						// var_l_sun must already hold the value for the same var_jd, so
						// _sunlongitude has to run first.
						var_mage=_pai(((var_l_moon == "" ? 0d : double.Parse(var_l_moon, cul))-(var_l_sun == "" ? 0d : double.Parse(var_l_sun, cul))).ToString(cul));
						// Turns the angle into days. 0.21276871 rad/day is 2π / 29.53, so 2π gives
						// 29.53 days and π gives about 14.77. The floor of this value indexes
						// _ilphase, which holds 30 images (0..29).
						var_mage=((var_mage == "" ? 0d : double.Parse(var_mage, cul))/0.21276871038558).ToString(cul);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_moonlongitude");
				return "";
			}
		}
		private string _gettableurl()
		{
			try
			{
						// Uses the same date, day range, units and site as the graph URL, so the
						// table matches the graph. It differs in asking for the table type with a
						// fixed 320 by 240 size and cleanout=1.
						return ("http://tbone.biol.sc.edu/tide/tideshow.cgi?"+"type=table;"+"tplotdir=horiz;"+"gx=320;"+"gy=240;"+"caltype=new;"+"interval=00%3A30;"+"glen="+var_glen+";"+"fontsize=%2B0;"+"units="+var_unit+";"+"cleanout=1;"+"comment=1;"+"year="+new DateTime((long)(var_cdate == "" ? 0d : double.Parse(var_cdate, cul))).Year.ToString(cul)+";"+"month="+new DateTime((long)(var_cdate == "" ? 0d : double.Parse(var_cdate, cul))).Month.ToString(cul)+";"+"day="+new DateTime((long)(var_cdate == "" ? 0d : double.Parse(var_cdate, cul))).Day.ToString(cul)+";"+"hour=00;"+"min=00;"+"tzone=local;"+"ampm24=24;"+"colortext=black;"+"colordatum=white;"+"colormsl=yellow;"+"colortics=red;"+"colorday=skyblue;"+"colornight=deep-%3Cbr%20%2F%3Eskyblue;"+"colorebb=seagreen;"+"colorflood=blue;"+"site="+var_site+";"+"d_year=;"+"d_month=Jan;"+"d_day=01;"+"d_hour=00;"+"d_min=00");
			}
			catch (Exception ex)
			{
				ShowError(ex,"_gettableurl");
				return "";
			}
		}
		/// <summary>
		/// The line order must match _loadinifile: sitenum, site, lat, lon, imgwidth, ticker, unit
		/// index, zone, glen. This is followed by 21 padding lines of "0" (indices 0..20). These
		/// are never read back.
		/// </summary>
		private string _saveinifile()
		{
			string a="";
			try
			{
						// The settings file is rewritten from the start each time, in UTF-8,
						// through the "c1" stream slot.
						htStreams.Add("c1",new CStreamWriter(Path.Combine(b4pdir,("shio.ini")),false,System.Text.Encoding.UTF8));
						((StreamWriter)htStreams["c1"]).WriteLine(var_sitenum);
						((StreamWriter)htStreams["c1"]).WriteLine(var_site);
						((StreamWriter)htStreams["c1"]).WriteLine(var_lat);
						((StreamWriter)htStreams["c1"]).WriteLine(var_lon);
						((StreamWriter)htStreams["c1"]).WriteLine(var_imgwidth);
						((StreamWriter)htStreams["c1"]).WriteLine(var_ticker);
						((StreamWriter)htStreams["c1"]).WriteLine(_cmbunits.SelectedIndex.ToString(cul));
						((StreamWriter)htStreams["c1"]).WriteLine(_txtzt.Text);
						((StreamWriter)htStreams["c1"]).WriteLine(_numglen.Value.ToString(cul));
						{
							a="0";
							double _st8 = 20d;
							for (double _ii8 = double.Parse(a, cul); _ii8 <= _st8; a = (_ii8 = _ii8 + (1d)).ToString(cul))
							{
								((StreamWriter)htStreams["c1"]).WriteLine("0");
							}
						}
						// The slot "c1" must be closed and removed here, because the same key is
						// added again below for lastdata.ini.
						if (htStreams.Contains("c1"))
						{
							((IStream)htStreams["c1"]).Close();
							htStreams.Remove("c1");
							GC.Collect();
						}
						// lastdata.ini is only rewritten after a successful download in this
						// session. Otherwise the previous file is left as it is.
						if (!(var_hasdata.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))
						{
							return "";
						}
						htStreams.Add("c1",new CStreamWriter(Path.Combine(b4pdir,("lastdata.ini")),false,System.Text.Encoding.UTF8));
						a="0";
						{
							// Every line of the small list is written, including heading lines
							// without ":". On the next start _loadinifile rebuilds both lists from
							// them.
							double _st8  = _lstsmall.Items.Count-1d;
							for (double _ii8 = double.Parse(a, cul); _ii8 <= _st8; a = (_ii8 = _ii8 + (1d)).ToString(cul))
							{
								((StreamWriter)htStreams["c1"]).WriteLine(((Object)_lstsmall.Items[(int)(a == "" ? 0d : double.Parse(a, cul))])+"");
							}
						}
						if (htStreams.Contains("c1"))
						{
							((IStream)htStreams["c1"]).Close();
							htStreams.Remove("c1");
							GC.Collect();
						}
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_saveinifile");
				return "";
			}
		}
		private string _mnuregister_click()
		{
			string a="";
			try
			{
						// The reminder timer is stopped while the input box is open, so no
						// reminder appears over it.
						_timerreg.Enabled=bool.Parse("false".ToLower(cul));
						a=_input.Show("Please enter your registration key"+"\r\n"+"and press the [OK] button.","Registration","",-1,-1);
						bool loop1 = false;
						while(true)
						{
							// A loop that runs at most once. An empty entry or a wrong key ends
							// it, and the reminder timer is restarted afterwards.
							if (CompareEqual(a,var_honyaku))
							{
								_reg.RootKey(2147483649u);
								// The key is written as the Owner value. _registration reads it on
								// the next start and then skips the reminder.
								_reg.SetStringValue(var_regkey,"Owner",var_honyaku);
								MessageBox.Show("The software is now registered. Thank you!"," Confirmation", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1);
								// After a successful registration the menu item is disabled, and
								// the method returns with the reminder timer still stopped.
								_mnuregister.Enabled=bool.Parse("false".ToLower(cul));
								return "";
							}
							else if (a == "") 
								loop1=true;
							else
							{
								MessageBox.Show("Wrong registration key!"," Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
								loop1=true;
							}
							if (loop1 || a!="")
								break;
							a="0";
						}
						// Reached after an empty entry or a wrong key. The one-minute reminder
						// starts again.
						_timerreg.Enabled=bool.Parse("true".ToLower(cul));
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnuregister_click");
				return "";
			}
		}
		
		private string _mnubacklight_click()
		{
			try
			{
						// Flips the flag as a string. The branch below sets the backlight and
						// keeps the menu check in step with it.
						var_backlight=(!((var_backlight.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))).ToString().ToLower(cul );
						if ((var_backlight.ToLower(cul ).ToString() == bool.TrueString.ToLower(cul)))
						{
							_hard.BackLightOn();
							_mnubacklight.Checked=bool.Parse("true".ToLower(cul));
						}
						else
						{
							_hard.BackLightNormal();
							_mnubacklight.Checked=bool.Parse("false".ToLower(cul));
						}
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnubacklight_click");
				return "";
			}
		}
		
		private string _registerpath()
		{
			try
			{
						// Switches to the current-user root and makes sure the subkey exists
						// before the Path value is written.
						_reg.RootKey(Registry.Registry.rtCurrentUser);
						_reg.CreateSubKey("",var_regkey);
						// Writes the program folder joined with the executable file name.
						_reg.SetStringValue(var_regkey,"Path",b4pdir + (@"\shio.exe"+""));
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_registerpath");
				return "";
			}
		}
		private string _buttnext_click()
		{
			try
			{
						// Pages one 240-pixel screen to the right of the graph. The image is glen
						// * 240 pixels wide. Example: with glen 3 the width is 720, and the offset
						// goes 0, -240, -480, then -720, which wraps back to 0.
						var_imgleft=((var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul))-240d).ToString(cul);
						// The comparison is on strings, so var_imgleft and var_imgwidth must stay
						// whole numbers formatted with the same culture.
						if (CompareEqual(var_imgleft,(0d-(var_imgwidth == "" ? 0d : double.Parse(var_imgwidth, cul))).ToString(cul)))
						{
							// Wrapping to 0 shows the first screen again after the last one.
							var_imgleft="0";
						}
						_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("tide.png")), (int)(var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul)), 7);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_buttnext_click");
				return "";
			}
		}
		/// <summary>
		/// Rotates the banner one character to the left on each 100 ms tick by moving the first
		/// character to the end.
		/// </summary>
		private string _timerbanner_tick()
		{
			try
			{
						// Example: "abc|" becomes "bc|a" on the next tick. The label shows the new
						// text.
						var_banner = Other.SubString(var_banner,1,(int)(var_banner.Length-1d)) + 
Other.SubString(var_banner,0,1);
			_labban.Text = var_banner + "";
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_timerbanner_tick");
				return "";
			}
		}

		/// <summary>
		/// Loads shio.ini into the settings and script variables, or sets first-run defaults, then
		/// refills both lists and the banner from lastdata.ini when it exists. A failure after el
		/// is set closes the program through the retry path.
		/// </summary>
		private string _loadinifile()
		{
			string a="";
			string b="";
			string c="";
			string d="";
			string e="";
			string f="";
			string g="";
			string h="";
			string i="";
			string j="";
			// The level is set to 1 right at the start of the work. Every failure in this method
			// then goes through the retry path rather than straight to ShowError.
			int el = 0;
			try
			{
					// Retry entry from the catch block. With flag 1, any open stream is closed, a
					// message names shio.ini, and the program closes.
					if (err_loadinifile > 0)
					{
						j=localVars[9];
						i=localVars[8];
						h=localVars[7];
						g=localVars[6];
						f=localVars[5];
						e=localVars[4];
						d=localVars[3];
						c=localVars[2];
						b=localVars[1];
						a=localVars[0];
						if (err_loadinifile == 1)
						{
							err_loadinifile = 0;
							if (htStreams.Contains("c1"))
							{
								((IStream)htStreams["c1"]).Close();
								htStreams.Remove("c1");
								GC.Collect();
							}
							MessageBox.Show("Initialization error. Please delete 'shio.ini' and try again."," Shio", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
							if (mainForm != null) mainForm.Close(); else CloseProgram();
							return "";
						}
					}
					// From here on a failure stores the locals, re-enters with err_loadinifile at
					// 1, shows the message and closes the program.
					el=1;
					if ((System.IO.File.Exists(Path.Combine(b4pdir,("shio.ini"))).ToString().ToLower(cul) == bool.TrueString.ToLower(cul)))
					{
						// The lines are read in the order _saveinifile writes them. A line missing
						// from a string field leaves "@eof@" in that field.
						htStreams.Add("c1",new CStreamReader(Path.Combine(b4pdir,("shio.ini")),System.Text.Encoding.UTF8));
						h=((StreamReader)htStreams["c1"]).ReadLine();
						var_sitenum=h == null ? "@eof@" : h;
						f=((StreamReader)htStreams["c1"]).ReadLine();
						var_site=f == null ? "@eof@" : f;
						g=((StreamReader)htStreams["c1"]).ReadLine();
						var_lat=g == null ? "@eof@" : g;
						d=((StreamReader)htStreams["c1"]).ReadLine();
						var_lon=d == null ? "@eof@" : d;
						e=((StreamReader)htStreams["c1"]).ReadLine();
						var_imgwidth=e == null ? "@eof@" : e;
						b=((StreamReader)htStreams["c1"]).ReadLine();
						var_ticker=b == null ? "@eof@" : b;
						// A missing or non-numeric line throws here, unlike the string fields
						// above that fall back to "@eof@". That exception leads to the retry path
						// and the shutdown message.
						_cmbunits.SelectedIndex=(int)double.Parse(((StreamReader)htStreams["c1"]).ReadLine(), cul);
						i=((StreamReader)htStreams["c1"]).ReadLine();
						_txtzt.Text=i == null ? "@eof@" : i;
						// The day range is set directly. The minimum of 1 is applied later in
						// _app_start.
						_numglen.Value=(int)double.Parse(((StreamReader)htStreams["c1"]).ReadLine(), cul);
						if (htStreams.Contains("c1"))
						{
							((IStream)htStreams["c1"]).Close();
							htStreams.Remove("c1");
							GC.Collect();
						}
						// A saved ini includes coordinates, so the map menu item can be enabled
						// without a download.
						_mnushowgoogle.Enabled=bool.Parse("true".ToLower(cul));
					}
					else
					{
						// First run with no ini file. The zone comes from the clock, the range is
						// 3 days, and the settings panel opens.
						_txtzt.Text=_gettimezone();
						_numglen.Value=3;
						_pansetting.Visible=bool.Parse("true".ToLower(cul));
					}
					// var_zt is taken from the zone text in both branches, so the moon calculation
					// has a zone even before the settings panel is confirmed.
					var_zt=_txtzt.Text;
					if ((System.IO.File.Exists(Path.Combine(b4pdir,("lastdata.ini"))).ToString().ToLower(cul) == bool.TrueString.ToLower(cul)))
					{
						// The banner starts with a marker that the data shown is the last saved
						// data. Each line read below is appended to it.
						var_banner=new string(' ',20)+"Last saved data"+new string(' ',20)+"Last saved data"+new string(' ',20);
						htStreams.Add("c1",new CStreamReader(Path.Combine(b4pdir,("lastdata.ini")),System.Text.Encoding.UTF8));
						// "@eof@" marks the end of the file. Every non-empty line goes to the
						// small list, and lines with ":" also go to the detail list.
						while( !CompareEqual(var_d,"@eof@"))
						{
							a=((StreamReader)htStreams["c1"]).ReadLine();
							var_d=a == null ? "@eof@" : a;
							if (CompareEqual(var_d,"@eof@"))
								break;
							_lstsmall.Items.Add(var_d);
							if ((var_d.IndexOf(":", 0).ToString(cul) != (-1d).ToString(cul)))
							{
								_lstlarge.Items.Add(var_d);
							}
							var_banner=var_banner+' '+""+ ' '+""+ ' '+""+ ' '+""+var_d+ ' '+""+ ' '+""+ ' '+""+ ' '+""+"|";
						}
						if (htStreams.Contains("c1"))
						{
							((IStream)htStreams["c1"]).Close();
							htStreams.Remove("c1");
							GC.Collect();
						}
					}
					else
						var_banner=new string(' ',6)+"When online: 1. select a site in the Data menu, 2. Pick a start date, 3. Set the prediction range and unit in the File menu, 4. Tap on [get] to download the data."+new string(' ',6);
					return "";
			}
			catch (Exception ex)
			{
				if (el > 0)
				{
					this.lastError=ex;
					this.err_loadinifile = el;
					this.localVars = new string[] {a,b,c,d,e,f,g,h,i,j};
					return _loadinifile();
				}
				else
					ShowError(ex,"_loadinifile");
				return "";
			}
		}
			/// <summary>
			/// The retry level for _loadinifile, used the same way as err_imgbuttconnect_click.
			/// </summary>
			int err_loadinifile=0;
		
		private string _mnunewsite_click()
		{
			try
			{
						// The site form is shown first. The table's current cell is then moved to
						// the saved row in the first column. Example: var_sitenum "0" selects the
						// first row.
						_frmselectsite.show();
						_tblsite.CurrentCell=new DataGridCell((int)(var_sitenum == "" ? 0d : double.Parse(var_sitenum, cul)),_tblsite.dataTable.Columns[_tblsite.TableStyles[0].GridColumnStyles[0].MappingName].Ordinal);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnunewsite_click");
				return "";
			}
		}
		private string _buttprev_click()
		{
			try
			{
						// Pages one screen back. Reaching +240 wraps to the last page: with width
						// 720 this is -720 + 240 = -480.
						var_imgleft=((var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul))+240d).ToString(cul);
						// Compared as strings. "240" appears only after a step back from offset 0.
						if (CompareEqual(var_imgleft,240+""))
						{
							var_imgleft=(0d-(var_imgwidth == "" ? 0d : double.Parse(var_imgwidth, cul))+240d).ToString(cul);
						}
						_frmmain.drawImage(_frmmain.graphics, Other.GetBitmapFromString(("tide.png")), (int)(var_imgleft == "" ? 0d : double.Parse(var_imgleft, cul)), 7);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_buttprev_click");
				return "";
			}
		}
		private string _cmbunits_selectionchanged(string var_index,string var_value)
		{
			try
			{
						bool loop2 = false;
						while(true)
						{
							// A loop that runs at most once. Index 0 means feet and 1 means
							// meters. Any other value leaves var_unit unchanged.
							if (CompareEqual(var_index,""+0))
							{
								var_unit="feet";
								loop2=true;
							}
							else if (CompareEqual(var_index,""+1))
							{
								var_unit="meters";
								loop2=true;
							}
							if (loop2 || var_index=="")
								break;
							var_index="0";
						}
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_cmbunits_selectionchanged");
				return "";
			}
		}

		private string _registration()
		{
			try
			{
						// The stored Owner value is read as a string and compared with the
						// expected key. A match disables the register menu and leaves the reminder
						// timer stopped, as initialize created it.
						if (CompareEqual(Other.GetStringFromObject(_reg.GetValue(var_regkey,"Owner")),var_honyaku))
						{
							_mnuregister.Enabled=bool.Parse("false".ToLower(cul));
							return "";
						}
						// Without a match, the reminder timer starts and fires every 60 seconds.
						_timerreg.Enabled=bool.Parse("true".ToLower(cul));
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_registration");
				return "";
			}
		}
		private string _mnuminimize_click()
		{
			try
			{
						// On the device, this hands the screen to the system's Today view. The
						// desktop disables this menu item in _app_start.
						_hard.ShowTodayScreen();
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnuminimize_click");
				return "";
			}
		}
		/// <summary>
		/// Copies the body of var_url into var_localfile in the program folder, using fresh
		/// request, response, reader and writer objects. On failure it closes the file and the
		/// response, then reports the error.
		/// </summary>
		private string _downloadfile(string var_localfile,string var_url)
		{
			string a="";
			try
			{
						htControls.Remove("_response");
						_response = new HTTP.WebResponse();
						htControls.Add("_response",_response);
						if (!CEnhancedObject.htShemotAzamim.Contains(_response))
							CEnhancedObject.htShemotAzamim.Add(_response,"_response");
						htControls.Remove("_request");
						_request = new HTTP.WebRequest(var_url);
						htControls.Add("_request",_request);
						if (!CEnhancedObject.htShemotAzamim.Contains(_request))
							CEnhancedObject.htShemotAzamim.Add(_request,"_request");
						// The same one-minute timeout as the page request.
						_request.TimeOut = 60000;
						_response.Value = _request.GetResponse();
						htControls.Remove("_reader");
						// The reader wraps the response stream. The writer below wraps the file
						// stream opened under "c1".
						_reader = new BinaryFile.BinaryFile(_response.GetStream(),bool.Parse("true".ToLower(cul)));
						htControls.Add("_reader",_reader);
						if (!CEnhancedObject.htShemotAzamim.Contains(_reader))
							CEnhancedObject.htShemotAzamim.Add(_reader,"_reader");
						htStreams.Add("c1",new CStreamRandom(Path.Combine(b4pdir,var_localfile),System.IO.FileMode.OpenOrCreate,System.IO.FileAccess.ReadWrite));
						htControls.Remove("_writer");
						_writer = new BinaryFile.BinaryFile((System.IO.Stream)htStreams["c1"],bool.Parse("false".ToLower(cul)));
						htControls.Add("_writer",_writer);
						if (!CEnhancedObject.htShemotAzamim.Contains(_writer))
							CEnhancedObject.htShemotAzamim.Add(_writer,"_writer");
						// Copies the download in 4096-byte chunks until a read returns 0.
						var_buffer=new byte[4096];
						// ReadBytes returns the count actually read, kept as a string. Only that
						// many bytes are written each time.
						a=_reader.ReadBytes((byte[])var_buffer,4096).ToString(cul);
						while ((a == "" ? 0d : double.Parse(a, cul)) > 0d)
						{
							_writer.WriteBytes((byte[])var_buffer,0,(int)(a == "" ? 0d : double.Parse(a, cul)));
							a=_reader.ReadBytes((byte[])var_buffer,4096).ToString(cul);
						}
						if (htStreams.Contains("c1"))
						{
							((IStream)htStreams["c1"]).Close();
							htStreams.Remove("c1");
							GC.Collect();
						}
						// The file is closed before the response, and the key "c1" is freed for
						// the next user.
						_response.Close();
						return "";
			}
			catch (Exception ex)
			{
				// A download cut off midway still closes the file and the response.
				if (htStreams.Contains("c1"))
				{
					((IStream)htStreams["c1"]).Close();
					htStreams.Remove("c1");
				}
				_response.Close();
				ShowError(ex,"_downloadfile");
				return "";
			}
		}
		private string _calendar_valuechanged()
		{
			try
			{
						// Only warns about the year range. The date itself is kept.
						if ((_calendar.Value.Year<1970d) || (_calendar.Value.Year>2025d))
						{
							MessageBox.Show("Tide predictions are limited to a period between 1970 and 2025."," Shio", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1);
						}
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_calendar_valuechanged");
				return "";
			}
		}
		private string _sunlongitude()
		{
			string a="";
			string b="";
			string c="";
			try
			{
						// The century count from the same reference epoch and offset that
						// _moonlongitude uses. That keeps the two longitudes on the same time
						// base.
						c=(((var_jd == "" ? 0d : double.Parse(var_jd, cul))-2.451545E+6+7.4074E-4)/36525d).ToString(cul);
						// Sun mean longitude, converted from degrees to radians by dividing by
						// var_rad. This value and the anomaly on the next line both use the
						// century count c from above.
						var_l_sun=((280.46645+36000.76983*(c == "" ? 0d : double.Parse(c, cul))+3.032E-4*((c == "" ? 0d : double.Parse(c, cul))*new DDouble(2d)))/(var_rad == "" ? 0d : double.Parse(var_rad, cul))).ToString(cul);
						// The sun's mean anomaly, already in radians, because it is passed
						// straight to Math.Sin below.
						a=((357.5291+35999.0503*(c == "" ? 0d : double.Parse(c, cul))-1.559E-4*((c == "" ? 0d : double.Parse(c, cul))*new DDouble(2d))-4.8E-7*((c == "" ? 0d : double.Parse(c, cul))*new DDouble(3d)))/(var_rad == "" ? 0d : double.Parse(var_rad, cul))).ToString(cul);
						// Equation of center, computed in degrees and then converted to radians
						// before it is added to the mean longitude.
						b=(((1.9146-0.004817*(c == "" ? 0d : double.Parse(c, cul))-1.4E-5*((c == "" ? 0d : double.Parse(c, cul))*new DDouble(2d)))*Math.Sin((a == "" ? 0d : double.Parse(a, cul)))+(0.019993-1.01E-4*(c == "" ? 0d : double.Parse(c, cul)))*Math.Sin(2d*(a == "" ? 0d : double.Parse(a, cul)))+2.9E-4*Math.Sin(3d*(a == "" ? 0d : double.Parse(a, cul))))/(var_rad == "" ? 0d : double.Parse(var_rad, cul))).ToString(cul);
						// The true longitude is left unwrapped. _moonlongitude wraps the
						// moon-minus-sun difference through _pai.
						var_l_sun=((var_l_sun == "" ? 0d : double.Parse(var_l_sun, cul))+(b == "" ? 0d : double.Parse(b, cul))).ToString(cul);
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_sunlongitude");
				return "";
			}
		}
		private string _tblsite_selectionchanged(string var_colname,string var_row)
		{
			string a="";
			string b="";
			try
			{
						// The row index arrives as a string and is kept as the saved site number.
						var_sitenum=var_row;
						// The site name is encoded as "%" plus DecToHex of each character, for use
						// in the URL's site= parameter.
						var_site=(string)_tblsite.GetCell(var_colname,(int)(var_sitenum == "" ? 0d : double.Parse(var_sitenum, cul)),true);
						// The button shows the plain site name, before it is encoded for the URL.
						_buttselected.Text=var_site;
						{
							b="0";
							double _st8  = var_site.Length-1d;
							for (double _ii8 = double.Parse(b, cul); _ii8 <= _st8; b = (_ii8 = _ii8 + (1d)).ToString(cul))
							{
								a=a+"%"+_bit.DecToHex(Other.SubString(var_site,(int)(b == "" ? 0d : double.Parse(b, cul)),1)[0]);
							}
						}
						var_site=a;
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_tblsite_selectionchanged");
				return "";
			}
		}
		private string _mnusetting_click()
		{
			try
			{
						_pansetting.Visible=bool.Parse("true".ToLower(cul));
						return "";
			}
			catch (Exception ex)
			{
				ShowError(ex,"_mnusetting_click");
				return "";
			}
		}

		/// <summary>
		/// Wraps an angle in radians into the range from 0 up to var_pi2, and returns it as a
		/// string.
		/// </summary>
		private string _pai(string var_x)
		{
			try
			{
						// Floor-based modulo keeps the result in the range 0 to 2π even for
						// negative input. Examples: 7 gives 0.7168, and -1 gives 5.2832.
						return ((var_x == "" ? 0d : double.Parse(var_x, cul))-Math.Floor((var_x == "" ? 0d : double.Parse(var_x, cul))/(var_pi2 == "" ? 0d : double.Parse(var_pi2, cul)))*(var_pi2 == "" ? 0d : double.Parse(var_pi2, cul))).ToString(cul);
			}
			catch (Exception ex)
			{
				ShowError(ex,"_pai");
				return "";
			}
		}

		/// <summary>
		/// Registers all subs by name, then builds the forms, panels, lists, buttons, timers and
		/// menus with fixed positions and sizes. Every object is added to its parent's Controls and
		/// to htControls under its name.
		/// </summary>
		private void initialize()
		{
			// Each delegate type matches the sub's argument count: del0 takes none, del1 one, del2
			// two, del3 three.
			htSubs.Add("_pai",new del1(_pai));
			htSubs.Add("_mnusetting_click",new del0(_mnusetting_click));
			htSubs.Add("_tblsite_selectionchanged",new del2(_tblsite_selectionchanged));
			htSubs.Add("_sunlongitude",new del0(_sunlongitude));
			htSubs.Add("_calendar_valuechanged",new del0(_calendar_valuechanged));
			htSubs.Add("_downloadfile",new del2(_downloadfile));
			htSubs.Add("_mnuminimize_click",new del0(_mnuminimize_click));
			htSubs.Add("_registration",new del0(_registration));
			htSubs.Add("_cmbunits_selectionchanged",new del2(_cmbunits_selectionchanged));
			htSubs.Add("_buttprev_click",new del0(_buttprev_click));
			htSubs.Add("_mnunewsite_click",new del0(_mnunewsite_click));
			htSubs.Add("_loadinifile",new del0(_loadinifile));
			htSubs.Add("_timerbanner_tick",new del0(_timerbanner_tick));
			htSubs.Add("_buttnext_click",new del0(_buttnext_click));
			htSubs.Add("_registerpath",new del0(_registerpath));
			htSubs.Add("_mnubacklight_click",new del0(_mnubacklight_click));
			htSubs.Add("_mnuregister_click",new del0(_mnuregister_click));
			htSubs.Add("_saveinifile",new del0(_saveinifile));
			htSubs.Add("_gettableurl",new del0(_gettableurl));
			htSubs.Add("_moonlongitude",new del0(_moonlongitude));
			htSubs.Add("_lstlarge_selectionchanged",new del2(_lstlarge_selectionchanged));
			htSubs.Add("_butttoday_click",new del0(_butttoday_click));
			htSubs.Add("_ni_click",new del0(_ni_click));
			htSubs.Add("_buttud_click",new del0(_buttud_click));
			htSubs.Add("_frmmain_close",new del0(_frmmain_close));
			htSubs.Add("_gettimezone",new del0(_gettimezone));
			htSubs.Add("_app_start",new del0(_app_start));
			htSubs.Add("_getgraphurl",new del0(_getgraphurl));
			htSubs.Add("_splitdata",new del3(_splitdata));
			htSubs.Add("_buttpanel_click",new del0(_buttpanel_click));
			htSubs.Add("_exitprogram",new del0(_exitprogram));
			htSubs.Add("_getcoordinates",new del0(_getcoordinates));
			htSubs.Add("_mnuupdatecab_click",new del0(_mnuupdatecab_click));
			htSubs.Add("_mnuexit_click",new del0(_mnuexit_click));
			htSubs.Add("_mnuabout_click",new del0(_mnuabout_click));
			htSubs.Add("_mnuticker_click",new del0(_mnuticker_click));
			htSubs.Add("_imgbuttconnect_click",new del0(_imgbuttconnect_click));
			htSubs.Add("_mnushowgoogle_click",new del0(_mnushowgoogle_click));
			htSubs.Add("_timerreg_tick",new del0(_timerreg_tick));
			htSubs.Add("_globals",new del0(_globals));

			_frmselectsite = new CEnhancedForm(this);
			_frmselectsite.name = "_frmselectsite";
			_frmselectsite.Text = "Shio";
			_frmselectsite.BackColor = Color.FromArgb(-2302756);
			// The background color is painted into the form's graphics surface, which later
			// drawImage calls draw over.
			_frmselectsite.graphics.FillRectangle(new SolidBrush(_frmselectsite.BackColor), 0, 0, _frmselectsite.Width, _frmselectsite.Height);
			_frmselectsite.AddEvents();
			htControls.Add("_frmselectsite",_frmselectsite);

			_buttselected = new CEnhancedImageButton(this);
			_buttselected.name = "_buttselected";
			_buttselected.Left = 0;
			_buttselected.Top = 20;
			_buttselected.Width = 240;
			_buttselected.Height = 20;
			_buttselected.Text = "";
			_buttselected.BackColor = Color.FromArgb(-12942144);
			_buttselected.ForeColor = Color.FromArgb(-1);
			_buttselected.imageMode = "cCenterImage";
			_buttselected.Transparent = false;
			// This button is disabled, and _tblsite_selectionchanged sets its text to the selected
			// site name.
			_buttselected.Enabled = false;
			_buttselected.Visible = true;
			_buttselected.Font = new Font(_buttselected.Font.Name, 8f, _buttselected.Font.Style);
			_buttselected.AddEvents();
			_frmselectsite.Controls.Add(_buttselected);
			htControls.Add("_buttselected",_buttselected);

			_tblsite = new CEnhancedTable(this, "_tblsite");
			_tblsite.name = "_tblsite";
			_tblsite.Left = 0;
			_tblsite.Top = 40;
			_tblsite.Width = 240;
			_tblsite.Height = 230;
			_tblsite.Text = "";
			_tblsite.propColor = Color.FromArgb(-657931);
			_tblsite.ForeColor = Color.FromArgb(-16777216);
			_tblsite.Enabled = true;
			_tblsite.Visible = true;
			_tblsite.Font = new Font(_tblsite.Font.Name, 9f, _tblsite.Font.Style);
			_tblsite.AddEvents();
			_frmselectsite.Controls.Add(_tblsite);
			htControls.Add("_tblsite",_tblsite);

			// A disabled header bar above the site table.
			_imagebutton29 = new CEnhancedImageButton(this);
			_imagebutton29.name = "_imagebutton29";
			_imagebutton29.Left = 0;
			_imagebutton29.Top = 0;
			_imagebutton29.Width = 245;
			_imagebutton29.Height = 20;
			_imagebutton29.Text = "Select a Site";
			_imagebutton29.BackColor = Color.FromArgb(-2830136);
			_imagebutton29.ForeColor = Color.FromArgb(-1);
			_imagebutton29.imageMode = "cStretchImage";
			_imagebutton29.Transparent = false;
			_imagebutton29.Enabled = false;
			_imagebutton29.Visible = true;
			_imagebutton29.MyBitmap = Other.GetBitmapFromResource("b4p.black.gif");
			_imagebutton29.Font = new Font(_imagebutton29.Font.Name, 9f, _imagebutton29.Font.Style);
			_imagebutton29.AddEvents();
			_frmselectsite.Controls.Add(_imagebutton29);
			htControls.Add("_imagebutton29",_imagebutton29);

			_frmabout = new CEnhancedForm(this);
			_frmabout.name = "_frmabout";
			_frmabout.Text = "Shio";
			_frmabout.BackColor = Color.FromArgb(-13143576);
			_frmabout.graphics.FillRectangle(new SolidBrush(_frmabout.BackColor), 0, 0, _frmabout.Width, _frmabout.Height);
			_frmabout.AddEvents();
			htControls.Add("_frmabout",_frmabout);

			_labterm = new CEnhancedLabel(this);
			_labterm.name = "_labterm";
			_labterm.Left = 10;
			_labterm.Top = 190;
			_labterm.Width = 230;
			_labterm.Height = 80;
			_labterm.Text = "";
			_labterm.BackColor = Color.FromArgb(-13143576);
			_labterm.ForeColor = Color.FromArgb(-1);
			_labterm.Enabled = true;
			_labterm.Visible = true;
			_labterm.Font = new Font(_labterm.Font.Name, 8f, _labterm.Font.Style);
			_frmabout.Controls.Add(_labterm);
			htControls.Add("_labterm",_labterm);

			_lababout = new CEnhancedLabel(this);
			_lababout.name = "_lababout";
			_lababout.Left = 50;
			_lababout.Top = 15;
			_lababout.Width = 185;
			_lababout.Height = 170;
			_lababout.Text = "";
			_lababout.BackColor = Color.FromArgb(-13143576);
			_lababout.ForeColor = Color.FromArgb(-1);
			_lababout.Enabled = true;
			_lababout.Visible = true;
			_lababout.Font = new Font(_lababout.Font.Name, 8f, _lababout.Font.Style);
			_frmabout.Controls.Add(_lababout);
			htControls.Add("_lababout",_lababout);

			_frmdetails = new CEnhancedForm(this);
			_frmdetails.name = "_frmdetails";
			_frmdetails.Text = "Shio";
			_frmdetails.BackColor = Color.FromArgb(-16777216);
			_frmdetails.graphics.FillRectangle(new SolidBrush(_frmdetails.BackColor), 0, 0, _frmdetails.Width, _frmdetails.Height);
			_frmdetails.AddEvents();
			htControls.Add("_frmdetails",_frmdetails);

			// The label above the moon image on the details form. _lstlarge_selectionchanged
			// writes the age text into it.
			_labage = new CEnhancedLabel(this);
			_labage.name = "_labage";
			_labage.Left = 0;
			_labage.Top = 0;
			_labage.Width = 70;
			_labage.Height = 25;
			_labage.Text = "";
			_labage.BackColor = Color.FromArgb(-16777216);
			_labage.ForeColor = Color.FromArgb(-1);
			_labage.Enabled = true;
			_labage.Visible = true;
			_labage.Font = new Font(_labage.Font.Name, 8f, _labage.Font.Style);
			_frmdetails.Controls.Add(_labage);
			htControls.Add("_labage",_labage);

			// The detail list of timed entries. Its selection event computes the moon age shown
			// above it.
			_lstlarge = new CEnhancedListBox(this);
			_lstlarge.name = "_lstlarge";
			_lstlarge.Left = 0;
			_lstlarge.Top = 100;
			_lstlarge.Width = 240;
			_lstlarge.Height = 170;
			_lstlarge.Text = "";
			_lstlarge.BackColor = Color.FromArgb(-15438385);
			_lstlarge.ForeColor = Color.FromArgb(-1);
			_lstlarge.Enabled = true;
			_lstlarge.Visible = true;
			_lstlarge.Font = new Font(_lstlarge.Font.Name, 8f, _lstlarge.Font.Style);
			_frmdetails.Controls.Add(_lstlarge);
			htControls.Add("_lstlarge",_lstlarge);
			_lstlarge.AddEvents();

			_frmmain = new CEnhancedForm(this);
			_frmmain.name = "_frmmain";
			_frmmain.Text = "Shio";
			_frmmain.BackColor = Color.FromArgb(-15438385);
			_frmmain.graphics.FillRectangle(new SolidBrush(_frmmain.BackColor), 0, 0, _frmmain.Width, _frmmain.Height);
			_frmmain.AddEvents();
			htControls.Add("_frmmain",_frmmain);

			// The settings panel starts hidden. _loadinifile shows it on the first run, and the ok
			// button hides it again.
			_pansetting = new CEnhancedPanel(this);
			_pansetting.name = "_pansetting";
			_pansetting.Left = 50;
			_pansetting.Top = 20;
			_pansetting.Width = 145;
			_pansetting.Height = 165;
			_pansetting.BackColor = Color.FromArgb(-7357203);
			_pansetting.Enabled = true;
			_pansetting.Visible = false;
			_pansetting.AddEvents();
			_frmmain.Controls.Add(_pansetting);
			htControls.Add("_pansetting",_pansetting);

			// The zone text defaults to "0", and on the first run _gettimezone replaces it.
			_txtzt = new CEnhancedTextBox(this);
			_txtzt.name = "_txtzt";
			_txtzt.Left = 20;
			_txtzt.Top = 130;
			_txtzt.Width = 75;
			_txtzt.Height = 22;
			_txtzt.Text = "0";
			_txtzt.BackColor = Color.FromArgb(-1);
			_txtzt.ForeColor = Color.FromArgb(-16777216);
			_txtzt.Enabled = true;
			_txtzt.Visible = true;
			_txtzt.Font = new Font(_txtzt.Font.Name, 9f, _txtzt.Font.Style);
			_txtzt.multiline = false;
			_txtzt.AddEvents();
			_pansetting.Controls.Add(_txtzt);
			htControls.Add("_txtzt",_txtzt);

			_label27 = new CEnhancedLabel(this);
			_label27.name = "_label27";
			_label27.Left = 100;
			_label27.Top = 130;
			_label27.Width = 45;
			_label27.Height = 20;
			_label27.Text = "Hours";
			_label27.BackColor = Color.FromArgb(-7357203);
			_label27.ForeColor = Color.FromArgb(-16777216);
			_label27.Enabled = true;
			_label27.Visible = true;
			_label27.Font = new Font(_label27.Font.Name, 9f, _label27.Font.Style);
			_pansetting.Controls.Add(_label27);
			htControls.Add("_label27",_label27);

			_label26 = new CEnhancedLabel(this);
			_label26.name = "_label26";
			_label26.Left = 20;
			_label26.Top = 110;
			_label26.Width = 115;
			_label26.Height = 20;
			_label26.Text = "Time Zone + DST";
			_label26.BackColor = Color.FromArgb(-7357203);
			_label26.ForeColor = Color.FromArgb(-16777216);
			_label26.Enabled = true;
			_label26.Visible = true;
			_label26.Font = new Font(_label26.Font.Name, 9f, _label26.Font.Style);
			_pansetting.Controls.Add(_label26);
			htControls.Add("_label26",_label26);

			_label25 = new CEnhancedLabel(this);
			_label25.name = "_label25";
			_label25.Left = 20;
			_label25.Top = 30;
			_label25.Width = 110;
			_label25.Height = 20;
			_label25.Text = "Forecast Interval";
			_label25.BackColor = Color.FromArgb(-7357203);
			_label25.ForeColor = Color.FromArgb(-16777216);
			_label25.Enabled = true;
			_label25.Visible = true;
			_label25.Font = new Font(_label25.Font.Name, 9f, _label25.Font.Style);
			_pansetting.Controls.Add(_label25);
			htControls.Add("_label25",_label25);

			_label24 = new CEnhancedLabel(this);
			_label24.name = "_label24";
			_label24.Left = 100;
			_label24.Top = 80;
			_label24.Width = 45;
			_label24.Height = 20;
			_label24.Text = "Units";
			_label24.BackColor = Color.FromArgb(-7357203);
			_label24.ForeColor = Color.FromArgb(-16777216);
			_label24.Enabled = true;
			_label24.Visible = true;
			_label24.Font = new Font(_label24.Font.Name, 9f, _label24.Font.Style);
			_pansetting.Controls.Add(_label24);
			htControls.Add("_label24",_label24);

			_cmbunits = new CEnhancedCombo(this);
			_cmbunits.name = "_cmbunits";
			_cmbunits.Left = 20;
			_cmbunits.Top = 80;
			_cmbunits.Width = 75;
			_cmbunits.Height = 22;
			_cmbunits.Text = "";
			_cmbunits.BackColor = Color.FromArgb(-1);
			_cmbunits.ForeColor = Color.FromArgb(-16777216);
			_cmbunits.Enabled = true;
			_cmbunits.Visible = true;
			_cmbunits.Font = new Font(_cmbunits.Font.Name, 9f, _cmbunits.Font.Style);
			// Index 0 is "English" and index 1 is "Metric". _cmbunits_selectionchanged maps them
			// to feet and meters.
			_cmbunits.Items.Add("English");
			_cmbunits.Items.Add("Metric");
			_pansetting.Controls.Add(_cmbunits);
			htControls.Add("_cmbunits",_cmbunits);
			_cmbunits.AddEvents();

			_buttpanel = new CEnhancedImageButton(this);
			_buttpanel.name = "_buttpanel";
			_buttpanel.Left = 120;
			_buttpanel.Top = 0;
			_buttpanel.Width = 25;
			_buttpanel.Height = 20;
			_buttpanel.Text = "ok";
			_buttpanel.BackColor = Color.FromArgb(-2830136);
			_buttpanel.ForeColor = Color.FromArgb(-1);
			_buttpanel.imageMode = "cStretchImage";
			_buttpanel.Transparent = false;
			_buttpanel.Enabled = true;
			_buttpanel.Visible = true;
			_buttpanel.MyBitmap = Other.GetBitmapFromResource("b4p.black.gif");
			_buttpanel.Font = new Font(_buttpanel.Font.Name, 9f, _buttpanel.Font.Style);
			_buttpanel.AddEvents();
			_pansetting.Controls.Add(_buttpanel);
			htControls.Add("_buttpanel",_buttpanel);

			_imagebutton35 = new CEnhancedImageButton(this);
			_imagebutton35.name = "_imagebutton35";
			_imagebutton35.Left = 0;
			_imagebutton35.Top = 0;
			_imagebutton35.Width = 120;
			_imagebutton35.Height = 20;
			_imagebutton35.Text = "Setting";
			_imagebutton35.BackColor = Color.FromArgb(-2830136);
			_imagebutton35.ForeColor = Color.FromArgb(-1);
			_imagebutton35.imageMode = "cStretchImage";
			_imagebutton35.Transparent = false;
			_imagebutton35.Enabled = false;
			_imagebutton35.Visible = true;
			_imagebutton35.MyBitmap = Other.GetBitmapFromResource("b4p.black.gif");
			_imagebutton35.Font = new Font(_imagebutton35.Font.Name, 9f, _imagebutton35.Font.Style);
			_imagebutton35.AddEvents();
			_pansetting.Controls.Add(_imagebutton35);
			htControls.Add("_imagebutton35",_imagebutton35);

			_label22 = new CEnhancedLabel(this);
			_label22.name = "_label22";
			_label22.Left = 100;
			_label22.Top = 50;
			_label22.Width = 45;
			_label22.Height = 20;
			_label22.Text = "Days";
			_label22.BackColor = Color.FromArgb(-7357203);
			_label22.ForeColor = Color.FromArgb(-16777216);
			_label22.Enabled = true;
			_label22.Visible = true;
			_label22.Font = new Font(_label22.Font.Name, 9f, _label22.Font.Style);
			_pansetting.Controls.Add(_label22);
			htControls.Add("_label22",_label22);

			_numglen = new CEnhancedNumUpDown(this);
			_numglen.name = "_numglen";
			_numglen.Left = 20;
			_numglen.Top = 50;
			_numglen.Width = 75;
			// The day range can go up to 21. The minimum of 1 is set in _app_start.
			_numglen.Maximum = 21;
			_numglen.Value = 3;
			_numglen.BackColor = Color.FromArgb(-1);
			_numglen.Enabled = true;
			_numglen.Visible = true;
			_numglen.AddEvents();
			_pansetting.Controls.Add(_numglen);
			htControls.Add("_numglen",_numglen);

			// The paging buttons, the calendar, the get button and the today button sit in one row
			// along the bottom of the main form.
			_buttnext = new CEnhancedImageButton(this);
			_buttnext.name = "_buttnext";
			_buttnext.Left = 40;
			_buttnext.Top = 248;
			_buttnext.Width = 20;
			_buttnext.Height = 20;
			_buttnext.Text = "";
			_buttnext.BackColor = Color.FromArgb(-8388608);
			_buttnext.ForeColor = Color.FromArgb(-5709061);
			_buttnext.imageMode = "cCenterImage";
			_buttnext.Transparent = false;
			_buttnext.Enabled = true;
			_buttnext.Visible = true;
			_buttnext.MyBitmap = Other.GetBitmapFromResource("b4p.next.gif");
			_buttnext.Font = new Font(_buttnext.Font.Name, 8f, _buttnext.Font.Style);
			_buttnext.AddEvents();
			_frmmain.Controls.Add(_buttnext);
			htControls.Add("_buttnext",_buttnext);

			_buttprev = new CEnhancedImageButton(this);
			_buttprev.name = "_buttprev";
			_buttprev.Left = 20;
			_buttprev.Top = 248;
			_buttprev.Width = 20;
			_buttprev.Height = 20;
			_buttprev.Text = "";
			_buttprev.BackColor = Color.FromArgb(-8388608);
			_buttprev.ForeColor = Color.FromArgb(-5709061);
			_buttprev.imageMode = "cCenterImage";
			_buttprev.Transparent = false;
			_buttprev.Enabled = true;
			_buttprev.Visible = true;
			_buttprev.MyBitmap = Other.GetBitmapFromResource("b4p.prev.gif");
			_buttprev.Font = new Font(_buttprev.Font.Name, 8f, _buttprev.Font.Style);
			_buttprev.AddEvents();
			_frmmain.Controls.Add(_buttprev);
			htControls.Add("_buttprev",_buttprev);

			// The moon images are kept in a plain list. _app_start fills it with 30 entries.
			_ilphase = new ArrayList();
			htControls.Add("_ilphase",_ilphase);

			_buttud = new CEnhancedImageButton(this);
			_buttud.name = "_buttud";
			_buttud.Left = 220;
			_buttud.Top = 248;
			_buttud.Width = 20;
			_buttud.Height = 20;
			_buttud.Text = "";
			_buttud.BackColor = Color.FromArgb(-8388608);
			_buttud.ForeColor = Color.FromArgb(-32640);
			_buttud.imageMode = "cStretchImage";
			_buttud.Transparent = false;
			_buttud.Enabled = true;
			_buttud.Visible = true;
			_buttud.MyBitmap = Other.GetBitmapFromResource("b4p.expand.gif");
			_buttud.Font = new Font(_buttud.Font.Name, 8f, _buttud.Font.Style);
			_buttud.AddEvents();
			_frmmain.Controls.Add(_buttud);
			htControls.Add("_buttud",_buttud);

			_calendar = new CEnhancedDateTime(this);
			_calendar.name = "_calendar";
			_calendar.Left = 60;
			_calendar.Top = 246;
			_calendar.Width = 86;
			_calendar.Height = 22;
			_calendar.dateFormat = "dd/mm/yyyy";
			_calendar.Value = DateTime.Now;
			_calendar.BackColor = Color.FromArgb(-7357203);
			_calendar.ForeColor = Color.FromArgb(-16777216);
			_calendar.Enabled = true;
			_calendar.Visible = true;
			_calendar.Font = new Font(_calendar.Font.Name, 9f, _calendar.Font.Style);
			_calendar.AddEvents();
			_frmmain.Controls.Add(_calendar);
			htControls.Add("_calendar",_calendar);

			_imgbuttconnect = new CEnhancedImageButton(this);
			_imgbuttconnect.name = "_imgbuttconnect";
			_imgbuttconnect.Left = 145;
			_imgbuttconnect.Top = 248;
			_imgbuttconnect.Width = 76;
			_imgbuttconnect.Height = 20;
			_imgbuttconnect.Text = "get";
			_imgbuttconnect.BackColor = Color.FromArgb(-8388608);
			_imgbuttconnect.ForeColor = Color.FromArgb(-1);
			_imgbuttconnect.imageMode = "cStretchImage";
			_imgbuttconnect.Transparent = false;
			_imgbuttconnect.Enabled = true;
			_imgbuttconnect.Visible = true;
			_imgbuttconnect.MyBitmap = Other.GetBitmapFromResource("b4p.black.gif");
			_imgbuttconnect.Font = new Font(_imgbuttconnect.Font.Name, 8f, _imgbuttconnect.Font.Style);
			_imgbuttconnect.AddEvents();
			_frmmain.Controls.Add(_imgbuttconnect);
			htControls.Add("_imgbuttconnect",_imgbuttconnect);

			_butttoday = new CEnhancedImageButton(this);
			_butttoday.name = "_butttoday";
			_butttoday.Left = 0;
			_butttoday.Top = 248;
			_butttoday.Width = 20;
			_butttoday.Height = 20;
			_butttoday.Text = "";
			_butttoday.BackColor = Color.FromArgb(-8388608);
			_butttoday.ForeColor = Color.FromArgb(-5709061);
			_butttoday.imageMode = "cCenterImage";
			_butttoday.Transparent = false;
			_butttoday.Enabled = true;
			_butttoday.Visible = true;
			_butttoday.MyBitmap = Other.GetBitmapFromResource("b4p.stop.gif");
			_butttoday.Font = new Font(_butttoday.Font.Name, 8f, _butttoday.Font.Style);
			_butttoday.AddEvents();
			_frmmain.Controls.Add(_butttoday);
			htControls.Add("_butttoday",_butttoday);

			// The banner is a single-line text box at the top of the main form, rotated by
			// _timerbanner_tick.
			_labban = new CEnhancedTextBox(this);
			_labban.name = "_labban";
			_labban.Left = 0;
			_labban.Top = 0;
			_labban.Width = 240;
			_labban.Height = 20;
			_labban.Text = "";
			_labban.BackColor = Color.FromArgb(-16777216);
			_labban.ForeColor = Color.FromArgb(-1);
			_labban.Enabled = true;
			_labban.Visible = true;
			_labban.Font = new Font(_labban.Font.Name, 8f, _labban.Font.Style);
			_labban.multiline = false;
			_labban.AddEvents();
			_frmmain.Controls.Add(_labban);
			htControls.Add("_labban",_labban);

			// Ticks every 100 ms to rotate the banner, and starts stopped until the ticker setting
			// turns it on.
			_timerbanner = new CEnhancedTimer(this);
			_timerbanner.name = "_timerbanner";
			_timerbanner.Enabled = false;
			_timerbanner.Interval = 100;
			_timerbanner.AddEvents();
			htControls.Add("_timerbanner",_timerbanner);

			// The one-minute registration reminder, started only by _registration or after
			// registration input.
			_timerreg = new CEnhancedTimer(this);
			_timerreg.name = "_timerreg";
			_timerreg.Enabled = false;
			_timerreg.Interval = 60000;
			_timerreg.AddEvents();
			htControls.Add("_timerreg",_timerreg);

			// The small list on the main form, which receives every non-empty table line.
			// _getcoordinates reads its third entry.
			_lstsmall = new CEnhancedListBox(this);
			_lstsmall.name = "_lstsmall";
			_lstsmall.Left = 0;
			_lstsmall.Top = 180;
			_lstsmall.Width = 241;
			_lstsmall.Height = 70;
			_lstsmall.Text = "";
			_lstsmall.BackColor = Color.FromArgb(-15438385);
			_lstsmall.ForeColor = Color.FromArgb(-1);
			_lstsmall.Enabled = true;
			_lstsmall.Visible = true;
			_lstsmall.Font = new Font(_lstsmall.Font.Name, 8f, _lstsmall.Font.Style);
			_frmmain.Controls.Add(_lstsmall);
			htControls.Add("_lstsmall",_lstsmall);
			_lstsmall.AddEvents();

			// Menus are attached by name. "_frmmain" takes the top-level menus, and items name
			// their parent menu. A text of "-" makes a separator.
			_mnufile = new CEnhancedMenu(this);
			_mnufile.name = "_mnufile";
			_mnufile.Text = "Program";
			_mnufile.Enabled = true;
			_mnufile.Checked = false;
			_mnufile.AddToObject("_frmmain");
			_mnufile.AddEvents();
			htControls.Add("_mnufile",_mnufile);

			_mnuabout = new CEnhancedMenu(this);
			_mnuabout.name = "_mnuabout";
			_mnuabout.Text = "&About";
			_mnuabout.Enabled = true;
			_mnuabout.Checked = false;
			_mnuabout.AddToObject("_mnufile");
			_mnuabout.AddEvents();
			htControls.Add("_mnuabout",_mnuabout);

			_mnuregister = new CEnhancedMenu(this);
			_mnuregister.name = "_mnuregister";
			_mnuregister.Text = "&Registration";
			_mnuregister.Enabled = true;
			_mnuregister.Checked = false;
			_mnuregister.AddToObject("_mnufile");
			_mnuregister.AddEvents();
			htControls.Add("_mnuregister",_mnuregister);

			_mnuupdatecab = new CEnhancedMenu(this);
			_mnuupdatecab.name = "_mnuupdatecab";
			_mnuupdatecab.Text = "&Download CAB";
			_mnuupdatecab.Enabled = true;
			_mnuupdatecab.Checked = false;
			_mnuupdatecab.AddToObject("_mnufile");
			_mnuupdatecab.AddEvents();
			htControls.Add("_mnuupdatecab",_mnuupdatecab);

			_mnusep1 = new CEnhancedMenu(this);
			_mnusep1.name = "_mnusep1";
			_mnusep1.Text = "-";
			_mnusep1.Enabled = true;
			_mnusep1.Checked = false;
			_mnusep1.AddToObject("_mnufile");
			_mnusep1.AddEvents();
			htControls.Add("_mnusep1",_mnusep1);

			_mnusetting = new CEnhancedMenu(this);
			_mnusetting.name = "_mnusetting";
			_mnusetting.Text = "&Setting";
			_mnusetting.Enabled = true;
			_mnusetting.Checked = false;
			_mnusetting.AddToObject("_mnufile");
			_mnusetting.AddEvents();
			htControls.Add("_mnusetting",_mnusetting);

			_mnuticker = new CEnhancedMenu(this);
			_mnuticker.name = "_mnuticker";
			_mnuticker.Text = "Show &Ticker";
			_mnuticker.Enabled = true;
			_mnuticker.Checked = false;
			_mnuticker.AddToObject("_mnufile");
			_mnuticker.AddEvents();
			htControls.Add("_mnuticker",_mnuticker);

			_mnusep2 = new CEnhancedMenu(this);
			_mnusep2.name = "_mnusep2";
			_mnusep2.Text = "-";
			_mnusep2.Enabled = true;
			_mnusep2.Checked = false;
			_mnusep2.AddToObject("_mnufile");
			_mnusep2.AddEvents();
			htControls.Add("_mnusep2",_mnusep2);

			_mnubacklight = new CEnhancedMenu(this);
			_mnubacklight.name = "_mnubacklight";
			_mnubacklight.Text = "Force &Backlight ON";
			_mnubacklight.Enabled = true;
			_mnubacklight.Checked = false;
			_mnubacklight.AddToObject("_mnufile");
			_mnubacklight.AddEvents();
			htControls.Add("_mnubacklight",_mnubacklight);

			_mnuminimize = new CEnhancedMenu(this);
			_mnuminimize.name = "_mnuminimize";
			_mnuminimize.Text = "&Minimize";
			_mnuminimize.Enabled = true;
			_mnuminimize.Checked = false;
			_mnuminimize.AddToObject("_mnufile");
			_mnuminimize.AddEvents();
			htControls.Add("_mnuminimize",_mnuminimize);

			_mnusep3 = new CEnhancedMenu(this);
			_mnusep3.name = "_mnusep3";
			_mnusep3.Text = "-";
			_mnusep3.Enabled = true;
			_mnusep3.Checked = false;
			_mnusep3.AddToObject("_mnufile");
			_mnusep3.AddEvents();
			htControls.Add("_mnusep3",_mnusep3);

			_mnuexit = new CEnhancedMenu(this);
			_mnuexit.name = "_mnuexit";
			_mnuexit.Text = "E&xit";
			_mnuexit.Enabled = true;
			_mnuexit.Checked = false;
			_mnuexit.AddToObject("_mnufile");
			_mnuexit.AddEvents();
			htControls.Add("_mnuexit",_mnuexit);

			_mnudata = new CEnhancedMenu(this);
			_mnudata.name = "_mnudata";
			_mnudata.Text = "Data";
			_mnudata.Enabled = true;
			_mnudata.Checked = false;
			_mnudata.AddToObject("_frmmain");
			_mnudata.AddEvents();
			htControls.Add("_mnudata",_mnudata);

			_mnunewsite = new CEnhancedMenu(this);
			_mnunewsite.name = "_mnunewsite";
			_mnunewsite.Text = "Select a &Site";
			_mnunewsite.Enabled = true;
			_mnunewsite.Checked = false;
			_mnunewsite.AddToObject("_mnudata");
			_mnunewsite.AddEvents();
			htControls.Add("_mnunewsite",_mnunewsite);

			_mnusep4 = new CEnhancedMenu(this);
			_mnusep4.name = "_mnusep4";
			_mnusep4.Text = "-";
			_mnusep4.Enabled = true;
			_mnusep4.Checked = false;
			_mnusep4.AddToObject("_mnudata");
			_mnusep4.AddEvents();
			htControls.Add("_mnusep4",_mnusep4);

			// Starts disabled, and is enabled once coordinates come from a download or a saved ini
			// file.
			_mnushowgoogle = new CEnhancedMenu(this);
			_mnushowgoogle.name = "_mnushowgoogle";
			_mnushowgoogle.Text = "Show in &Google Maps";
			_mnushowgoogle.Enabled = false;
			_mnushowgoogle.Checked = false;
			_mnushowgoogle.AddToObject("_mnudata");
			_mnushowgoogle.AddEvents();
			htControls.Add("_mnushowgoogle",_mnushowgoogle);
		}
		
		
		/// <summary>
		/// Every sub returns a string and takes only strings, so one of these four types covers any
		/// sub registered in htSubs.
		/// </summary>
		public delegate string del0();
		public delegate string del1(string a);
		public delegate string del2(string a,string b);
		public delegate string del3(string a,string b,string c);
		
		
		
		
		
		private CEnhancedForm _frmselectsite=null;
		private CEnhancedImageButton _buttselected=null;
		private CEnhancedTable _tblsite=null;
		private CEnhancedImageButton _imagebutton29=null;
		private CEnhancedForm _frmabout=null;
		private CEnhancedLabel _labterm=null;
		private CEnhancedLabel _lababout=null;
		private CEnhancedForm _frmdetails=null;
		private CEnhancedLabel _labage=null;
		private CEnhancedListBox _lstlarge=null;
		private CEnhancedForm _frmmain=null;
		private CEnhancedPanel _pansetting=null;
		private CEnhancedTextBox _txtzt=null;
		private CEnhancedLabel _label27=null;
		private CEnhancedLabel _label26=null;
		private CEnhancedLabel _label25=null;
		private CEnhancedLabel _label24=null;
		private CEnhancedCombo _cmbunits=null;
		private CEnhancedImageButton _buttpanel=null;
		private CEnhancedImageButton _imagebutton35=null;
		private CEnhancedLabel _label22=null;
		private CEnhancedNumUpDown _numglen=null;
		private CEnhancedImageButton _buttnext=null;
		private CEnhancedImageButton _buttprev=null;
		private ArrayList _ilphase=null;
		private CEnhancedImageButton _buttud=null;
		private CEnhancedDateTime _calendar=null;
		private CEnhancedImageButton _imgbuttconnect=null;
		private CEnhancedImageButton _butttoday=null;
		private CEnhancedTextBox _labban=null;
		private CEnhancedTimer _timerbanner=null;
		private CEnhancedTimer _timerreg=null;
		private CEnhancedListBox _lstsmall=null;
		private CEnhancedMenu _mnufile=null;
		private CEnhancedMenu _mnuabout=null;
		private CEnhancedMenu _mnuregister=null;
		private CEnhancedMenu _mnuupdatecab=null;
		private CEnhancedMenu _mnusep1=null;
		private CEnhancedMenu _mnusetting=null;
		private CEnhancedMenu _mnuticker=null;
		private CEnhancedMenu _mnusep2=null;
		private CEnhancedMenu _mnubacklight=null;
		private CEnhancedMenu _mnuminimize=null;
		private CEnhancedMenu _mnusep3=null;
		private CEnhancedMenu _mnuexit=null;
		private CEnhancedMenu _mnudata=null;
		private CEnhancedMenu _mnunewsite=null;
		private CEnhancedMenu _mnusep4=null;
		private CEnhancedMenu _mnushowgoogle=null;
		
		/// <summary>
		/// Helper objects created in _app_start or during downloads. Each is replaced and
		/// registered again whenever it is re-created.
		/// </summary>
		private Bitwise.Bitwise _bit=null;
		private HTTP.WebResponse _response=null;
		private BinaryFile.BinaryFile _writer=null;
		private Registry.Registry _reg=null;
		private BinaryFile.BinaryFile _bin=null;
		/// <summary>
		/// Typed as object because it holds a string array of table lines or coordinate halves,
		/// which the code casts back when it reads them.
		/// </summary>
		private object var_data=null;
		/// <summary>
		/// Holds the initial empty string array, and later the 4096-byte buffer that _downloadfile
		/// reuses for each read.
		/// </summary>
		private object var_buffer=null;
		private System.Hardware _hard=null;
		private ControlsExDevice.InputBox _input=null;
		private BinaryFile.BinaryFile _reader=null;
		private HTTP.WebRequest _request=null;
		private NotifyIconNS.NotifyIcon _ni=null;
		/// <summary>
		/// The script variables, all kept as strings. Numeric ones are parsed with cul on each use,
		/// and an empty string counts as 0.
		/// </summary>
		private string var_browser="";
		private string var_backlight="";
		private string var_d="";
		private string var_glen="";
		private string var_cdate="";
		private string var_imgheight="";
		private string var_mage="";
		private string var_hasdata="";
		private string var_pi="";
		private string var_unit="";
		/// <summary>
		/// The horizontal offset of the graph in pixels. It is 0 or a negative multiple of 240,
		/// down to one screen short of var_imgwidth.
		/// </summary>
		private string var_imgleft="";
		private string var_zt="";
		private string var_site="";
		private string var_banner="";
		private string var_tb="";
		private string var_l_sun="";
		private string var_ticker="";
		private string var_lat="";
		private string var_sitenum="";
		private string var_rad="";
		private string var_jd="";
		private string var_lon="";
		private string var_pi2="";
		private string var_ht="";
		private string var_honyaku="";
		private string var_regkey="";
		private string var_l_moon="";
		private string var_ew="";
		private string var_png="";
		/// <summary>
		/// The graph width in pixels, equal to 240 times the day range. The paging buttons wrap at
		/// this value.
		/// </summary>
		private string var_imgwidth="";
		private string var_ns="";
		private string var_loadedfile="";
			}
		}
