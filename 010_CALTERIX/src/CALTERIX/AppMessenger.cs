/*
 * Passes messages of type T through a shared folder. Send serializes each message with
 * XmlEasySerializer to its own uniquely named XML file in that folder. The FileSystemWatcher
 * started by Monitor picks up files whose names begin with the type name, restores each one,
 * raises NewMessege and then deletes the file. Read and handler failures are raised as
 * MonitorError events instead of being thrown, because they happen on the watcher's thread pool
 * thread and not inside a caller's call. Files are only picked up after Monitor has run; Send
 * works without it.
 */
using System;
using System.IO;

namespace CALTERIX
{
	//==========================================================================
	//	class AppMessenger
	//==========================================================================
	public class AppMessenger<T> where T : EventArgs
	{
		//======================================================================
		//	Attributes
		//======================================================================
		FileSystemWatcher Watcher;
		/// <summary>
		/// The folder used both for writing and for watching; it is set once, in the constructor.
		/// </summary>
		private string _Directory;

		//======================================================================
		//	Events
		//======================================================================
		public event EventHandler<T> NewMessege;
		public event EventHandler<MonitorErrorEventArgs> MonitorError;

		//======================================================================
		//	Accessors
		//======================================================================
		public string Directory
		{
			get { return _Directory; }
		}

		//======================================================================
		//	Constructor
		//======================================================================
		public AppMessenger(string directory)
		{
			_Directory = directory;
			if (!File.Exists(Directory))
				System.IO.Directory.CreateDirectory(Directory);
		}

		//======================================================================
		//	Monitor
		//======================================================================
		public void Monitor()
		{
			Watcher = new FileSystemWatcher();
			Watcher.Path = Directory;
			// Concatenating typeof(T) to a string gives the type's full name. For a type
			// CALTERIX.Ping the filter is 'CALTERIX.Ping-*.xml', so messengers of other types
			// ignore these files.
			Watcher.Filter = typeof(T) + "-*.xml";
			// Only Created and Renamed are handled, so files already in the folder before Monitor
			// runs are never read.
			Watcher.Created += new FileSystemEventHandler(Watcher_Created);
			// RenamedEventArgs derives from FileSystemEventArgs, so one handler serves both
			// events, and FullPath is then the new name.
			Watcher.Renamed += new RenamedEventHandler(Watcher_Created);
			Watcher.EnableRaisingEvents = true;
		}

		//======================================================================
		//	Send
		//======================================================================
		public void Send(T message)
		{
			// GetRandomFileName returns an eight-plus-three name with its own dot, but the whole
			// name still ends in '.xml', so it matches the watcher's filter.
			string filename = StringUtils.Format("{}/{}-{}.xml", Directory, typeof(T),
				Path.GetRandomFileName());

			try
			{
				XmlEasySerializer<T> x = new XmlEasySerializer<T>();
				x.Save(message, filename);
			}
			catch (Exception e)
			{
				// The path goes into the wrapping exception so that a failed write can be traced
				// to its file.
				throw new Exception("error saving app message to file " + filename, e);
			}
		}

		//======================================================================
		//	Watcher_Created
		//======================================================================
		private void Watcher_Created(object sender, FileSystemEventArgs e)
		{
			try
			{
				XmlEasySerializer<T> x = new XmlEasySerializer<T>();
				// The sender renames the file only after writing it, so the read sees a whole
				// message. A read failure is reported as a MonitorError, and the file is left in place.
				OnNewMessege(x.Restore(e.FullPath));
				// The file is deleted only after every NewMessege handler has returned. If a
				// handler throws, control jumps to the catch, the error is reported as
				// MonitorError, and the file stays in the folder.
				File.Delete(e.FullPath);
			}
			catch (Exception err)
			{
				OnMonitorError(new Exception("error reading app message " + e.FullPath, err));
			}
		}

		//======================================================================
		//	OnNewMessege
		//======================================================================
		protected virtual void OnNewMessege(T message)
		{
			// With no subscribers the restored message is dropped, but the caller still deletes
			// the file.
			if (NewMessege != null)
				NewMessege(this, message);
		}

		//======================================================================
		//	OnMonitorError
		//======================================================================
		protected virtual void OnMonitorError(Exception ex)
		{
			if (MonitorError != null)
			{
				MonitorErrorEventArgs args = new MonitorErrorEventArgs();
				args.Exception = ex;
				MonitorError(this, args);
			}
		}

		//==========================================================================
		//	class MonitorErrorEventArgs
		//==========================================================================
		public class MonitorErrorEventArgs : EventArgs
		{
			/// <summary>
			/// Set by OnMonitorError to the wrapping exception. Its inner exception is the original
			/// read or handler failure.
			/// </summary>
			public Exception Exception;

			public string Msg
			{
				get { return Com.Elbetec.MiscUtils.Concat_Exceptions(Exception); }
			}
		}
	}
}
