/*
 * Exposes scheduler server operations to COM callers through two classes, Messaging and Tasks.
 * Each public call clears a shared static error record, builds a fresh Connection, wraps one proxy
 * call in a Func<object> and hands it to SendCommand. Exceptions are caught and stored as an error
 * number and text rather than thrown, so callers read LastErrorNumber and LastErrorText after each
 * call. The error record is static and shared by every instance of both classes, so each call
 * overwrites the previous result. For Tasks, Connect must succeed before NewTask returns a task.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Pegasus.Scheduler;
using Pegasus.SchedulerInterface.Classes;

namespace Pegasus.SchedulerInterface
{
	internal static class StaticValues
	{
		/// <summary>
		/// Stored as its int value in LastErrorNumber; NoError (0) means the last call succeeded.
		/// </summary>
		internal enum ErrorCode
		{
			NoError = 0,
			LaunchError = 1,
			ConnectError = 2,
			NotConfiguredError = 3,
			DirectCustomTask = 1000,
			ConnectFirst = 1001,
			InvalidVariant = 1002,
			OperaUser = 1003,
			ServerWrite = 1004,
			ServerVersion = 1005,
			TaskSave = 1007,
			TaskValidation = 1100,
			DirectMessage = 2000,
			MessageSave = 2001,
			ConversionFailure = 2002,
			GetBatchStatusCounts = 2003,
			GetBatchItems = 2004,
			GetItemDetails = 2005,
			ResendMessages = 2006,
			CommonAttachment = 2007
		}

		/// <summary>
		/// Static, so one value is shared by all Messaging and Tasks instances and reflects only
		/// the most recent call.
		/// </summary>
		internal static int LastErrorNumber { get; private set; }
		internal static string LastErrorText { get; private set; }

		/// <summary>
		/// Called first by most public entry points so a stale error from an earlier call is not
		/// reported.
		/// </summary>
		internal static void ClearError()
		{
			SetError(ErrorCode.NoError, string.Empty);
		}
		internal static void SetError(ErrorCode errCode, string errText) => SetError((int)errCode, errText);

		/// <summary>
		/// Private int overload; outside callers must go through the ErrorCode overload.
		/// </summary>
		private static void SetError(int errNumber, string errText)
		{
			LastErrorNumber = errNumber;
			LastErrorText = errText;
		}
	}

	// Messaging Interop
	#region Messaging Interop

	[Guid("58199396-FAB7-4488-B832-B298DA7468F9")]
	[ComVisible(true)]
	public class Messaging
	{
		[ComVisible(true)]
		public Message NewMessage(string controlXML)
		{
			StaticValues.ClearError();
			return new Message(controlXML);
		}

		[ComVisible(true)]
		public bool ConvertFile(string fileNameIn, string fileNameOut)
		{
			StaticValues.ClearError();
			bool retVal;

			try
			{
				// A new Connection is created per call; nothing is kept between calls.
				Connection cnx = new Connection();

				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.ConvertFile(fileNameIn, fileNameOut);
				};

				var response = cnx.SendCommand(ProxyFunction);

				// bool.ToString gives "True", so any other reply, such as "False" or a message,
				// becomes the error text and the method returns false.
				if (response.ToString() != true.ToString())
				{
					StaticValues.SetError(StaticValues.ErrorCode.ConversionFailure, response.ToString());
					retVal = false;
				}
				else
				{
					// Only reached when the reply reads "True", so this always yields true.
					retVal = bool.Parse(response.ToString());
				}
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.ConversionFailure, exception.Message);
				retVal = false;
			}

			return retVal;
		}

		[ComVisible(true)]
		public string GetBatchStatusCounts(int batchId)
		{
			StaticValues.ClearError();

			try
			{
				Connection cnx = new Connection();

				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.GetBatchStatusCounts(batchId);
				};

				// A reply that is not a string throws InvalidCastException here, which the catch
				// records.
				return (string)cnx.SendCommand(ProxyFunction);
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.GetBatchStatusCounts, exception.Message);
				// Failures come back as text starting with '*' instead of an exception; the error
				// number identifies the operation.
				return "*Error while getting batch status counts";
			}
		}

		[ComVisible(true)]
		public string GetBatchItems(int batchId, string statusCode)
		{
			StaticValues.ClearError();
			try
			{
				Connection cnx = new Connection();

				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.GetBatchItems(batchId, statusCode);
				};

				return (string)cnx.SendCommand(ProxyFunction);
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.GetBatchItems, exception.Message);
				return "*Error while getting batch items";
			}
		}

		[ComVisible(true)]
		public string GetItemDetails(int batchId, string reference)
		{
			StaticValues.ClearError();
			try
			{
				Connection cnx = new Connection();

				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.GetItemDetails(batchId, reference);
				};

				return (string)cnx.SendCommand(ProxyFunction);
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.GetItemDetails, exception.Message);
				return "*Error while getting item details";
			}
		}

		[ComVisible(true)]
		public bool Connect()
		{
			StaticValues.ClearError();
			bool retVal = false;
			try
			{
				Connection cnx = new Connection();
				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.GetServiceVersion();
				};
				// Culture-aware string comparison of the version text: "2.10.00" passes, while
				// "1.99.00" sorts below "2.00.00" and sets ServerVersion.
				retVal = cnx.SendCommand(ProxyFunction).ToString().CompareTo("2.00.00") >= 0;
				if (!retVal)
				{
					StaticValues.SetError(StaticValues.ErrorCode.ServerVersion, "The Scheduler Server is not the correct version.");
				}
			}
			catch (Exception exception)
			{
				// retVal is still false here, so a failed call returns false with ConnectError.
				StaticValues.SetError(StaticValues.ErrorCode.ConnectError, exception.Message);
			}

			return retVal;
		}


		[ComVisible(true)]
		public string ResendMessages(string batchesAndReferences)
		{
			StaticValues.ClearError();
			try
			{
				Connection cnx = new Connection();

				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.ResendMessages(batchesAndReferences);
				};

				return (string)cnx.SendCommand(ProxyFunction);
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.ResendMessages, exception.Message);
				return "*Error while resending messages";
			}
		}

		[ComVisible(true)]
		public bool IsConfigured()
		{
			StaticValues.ClearError();
			bool retVal;

			try
			{
				Connection cnx = new Connection();

				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.IsConfigured();
				};
				var response = cnx.SendCommand(ProxyFunction);

				// Same "True" check as ConvertFile, but every failure is reported as
				// NotConfiguredError.
				if (response.ToString() != true.ToString())
				{
					StaticValues.SetError(StaticValues.ErrorCode.NotConfiguredError, "Scheduler is installed, but not yet configured.");
					retVal = false;
				}
				else
				{
					retVal = bool.Parse(response.ToString());
				}
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.NotConfiguredError, exception.Message);
				retVal = false;
			}

			return retVal;
		}
		[ComVisible(true)]
		public string GetVersion()
		{
			StaticValues.ClearError();
			string retVal = string.Empty;
			try
			{
				Connection cnx = new Connection();
				Func<object> ProxyFunction = () =>
				{
					return cnx.Proxy.GetServiceVersion();
				};
				// On failure the empty initial value is returned and ConnectError is set.
				retVal = cnx.SendCommand(ProxyFunction).ToString();
			}
			catch (Exception exception)
			{
				StaticValues.SetError(StaticValues.ErrorCode.ConnectError, exception.Message);
			}

			return retVal;
		}

		[ComVisible(true)]
		public string LastErrorText { get => StaticValues.LastErrorText; }

		[ComVisible(true)]
		public int LastErrorNumber { get => StaticValues.LastErrorNumber; }
	}

	#endregion

	// Tasks Interop
	#region Tasks Interop

	[Guid("6189DCFA-075A-4160-8DE7-37190E1E45B9")]
	[ComVisible(true)]

	public class Tasks
	{
		/// <summary>
		/// Set by Connect and read by NewTask; connectedOK reflects only the latest Connect call.
		/// </summary>
		private string activeVariant = string.Empty;
		private string activeUser = string.Empty;
		private bool connectedOK;

		[ComVisible(true)]
		public bool Connect(string operaVariant, string operaUser)
		{
			// Cleared first so a failed Connect leaves no variant or user from an earlier success.
			activeVariant = string.Empty;
			activeUser = string.Empty;
			StaticValues.ClearError();
			// Only the exact strings "VFP3" and "SQL3" are accepted.
			if (operaVariant == "VFP3" || operaVariant == "SQL3")
				activeVariant = operaVariant;
			else
				StaticValues.SetError(StaticValues.ErrorCode.InvalidVariant, "Invalid or no operaVariant specified.");

			// If both arguments are invalid, this OperaUser error overwrites the InvalidVariant
			// error set above.
			if (!string.IsNullOrEmpty(operaUser))
				activeUser = operaUser;
			else
				StaticValues.SetError(StaticValues.ErrorCode.OperaUser, "The operaUser must be specified.");

			// The server is contacted only when both values passed validation.
			connectedOK = activeUser != string.Empty && activeVariant != string.Empty;
			try
			{
				if (connectedOK)
				{
					Connection cnx = new Connection();
					Func<object> ProxyFunction = () =>
					{
						return cnx.Proxy.GetServiceVersion();
					};
					string version = cnx.SendCommand(ProxyFunction).ToString();
					// Tasks requires at least "2.20.00", a higher minimum than Messaging.Connect's
					// "2.00.00".
					connectedOK = version.CompareTo("2.20.00") >= 0;
					if (!connectedOK)
					{
						StaticValues.SetError(StaticValues.ErrorCode.ServerVersion, "The Scheduler Server is not the correct version.");
					}
				}
			}
			catch (Exception exception)
			{
				// Any exception from the server call leaves the object unconnected even after
				// validation passed.
				connectedOK = false;
				StaticValues.SetError(StaticValues.ErrorCode.ConnectError, exception.Message);
			}
			return connectedOK;
		}

		[ComVisible(true)]
		public CustomTask NewTask()
		{
			StaticValues.ClearError();
			CustomTask ct = null;
			// Returns null with ConnectFirst unless the latest Connect succeeded.
			if (connectedOK)
			{
				ct = new CustomTask(activeVariant, activeUser);
			}
			else
			{
				StaticValues.SetError(StaticValues.ErrorCode.ConnectFirst, "Connect must be called before calling NewTask.");
			}

			return ct;
		}

		[ComVisible(true)]
		public bool IsEditorAvailable()
		{
			// this also checks the editor version
			bool retVal = false;

			// The error state is neither cleared nor set here; a null or empty ToolsPath setting
			// yields false.
			string path = CUtilities.GetSchedulerSetting("ToolsPath");
			if (!string.IsNullOrEmpty(path))
			{
				try
				{
					retVal = File.Exists(Path.Combine(path, "ScheduleEditor.exe"));
					if (retVal)
					{
						// "1.43.00".CompareTo(v) <= 0 holds when v sorts at or above "1.43.00",
						// e.g. "1.50.00" passes and "1.42.00" fails.
						retVal = "1.43.00".CompareTo(CUtilities.GetPegrelVersion(Path.Combine(path, "Pegrel.txt"))) <= 0;
					}
				}
				catch
				{
					// Any failure while reading the file or version is treated as the editor being
					// unavailable.
					retVal = false;
				}
			}
			return retVal;
		}
		/// <summary>
		/// Reads the shared static record, so it may report an error from a call on another
		/// instance.
		/// </summary>
		[ComVisible(true)]
		public string LastErrorText { get => StaticValues.LastErrorText; }

		[ComVisible(true)]
		public int LastErrorNumber { get => StaticValues.LastErrorNumber; }
	}



	#endregion

}
