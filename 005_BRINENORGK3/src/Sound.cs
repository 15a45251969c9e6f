/*
 * Caches one Sound object per full file path and plays that file through DirectShow's filter graph
 * COM object, with each playback running on its own task. Play builds and renders a graph on the
 * caller's thread, then wraps it in a Playing object that adds itself to the owner's list of live
 * playbacks. PlayTask runs the graph, waits for it to end and takes the entry off the list again.
 * StopAll and Dispose reach the same list to cancel every live playback, and one lock object
 * guards every change to it.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Threading.Tasks;

namespace BRINENOR.GK3
{
	[DataContract]
	sealed class Sound : IDisposable
	{
		#region Constants

		/// <summary>
		/// EC_COMPLETE is matched against the event code that WaitForCompletion reports in
		/// PlayTask.
		/// </summary>
		const int EC_COMPLETE = 1, E_ABORT = -2147467260;

		#endregion

		#region Instance creator

		/// <summary>
		/// Keying on the full path means two relative names for one file share a single instance;
		/// ConcurrentDictionary may run the factory more than once under a race, but only one
		/// result is stored and returned.
		/// </summary>
		public static Sound GetInstance(string fileName)
		{
			return s_soundInstances.GetOrAdd(Path.GetFullPath(fileName), filePath => new Sound(filePath));
		}

		#endregion

		#region Class properties

		public string FileName { get { return _fileName; } }

		[DataMember(Name = "filePath")]
		public string FilePath
		{
			get { return _filePath; }
			// Setting the path also refreshes the bare file name, so deserialization, which goes
			// through this setter, restores both fields.
			private set { _filePath = value; _fileName = Path.GetFileName(value); }
		}

		#endregion

		#region Instance variables

		string _fileName;
		string _filePath;
		object _playingSoundsListLock;
		LinkedList<Playing> _playingSounds;

		#endregion

		#region Constructors

		static ConcurrentDictionary<string, Sound> s_soundInstances = new ConcurrentDictionary<string, Sound>();

		private Sound(string filePath)
		{
			Init();
			FilePath = filePath;
		}

		/// <summary>
		/// DataContract deserialization does not run the constructor, so the lock and list must be
		/// rebuilt here or every later Play, StopAll or removal would find them null.
		/// </summary>
		[OnDeserialized]
		void OnDeserialized(StreamingContext context)
		{
			Init();
		}

		void Init()
		{
			_playingSoundsListLock = new object();
			_playingSounds = new LinkedList<Playing>();
		}

		#endregion

		#region Instance methods

		public void Dispose()
		{
			StopAll();
			s_soundInstances.TryRemove(_filePath);
		}

		/// <summary>
		/// Runs on a worker task, so Started and Completed are raised on that thread. Completed
		/// fires only when the wait ends with EC_COMPLETE; a stopped graph only comes off the list.
		/// </summary>
		void PlayTask(Playing playingSound)
		{
			var filgraph = playingSound.Filgraph;
			var mediaEvent = (QuartzTypeLib.IMediaEvent)filgraph;
			filgraph.Run();
			playingSound.RaiseStarted();
			int eventCode;
			mediaEvent.WaitForCompletion(int.MaxValue, out eventCode);
			filgraph.Stop();
			lock (_playingSoundsListLock) playingSound.RemoveFromList();
			if (eventCode == EC_COMPLETE) playingSound.RaiseCompleted();
		}

		public interface IPlaying : IDisposable
		{
			event EventHandler Started;
			event EventHandler Completed;
			event EventHandler Canceled;
			QuartzTypeLib.FilgraphManager Filgraph { get; }
		}

		/// <summary>
		/// Creating or rendering the graph can fail with a COMException. Five known codes become an
		/// Exception with a readable message and the original as its inner exception, and `throw`
		/// passes any other code on unchanged.
		/// </summary>
		public IPlaying Play()
		{
			const int VFW_E_NO_AUDIO_HARDWARE = unchecked((int)0x80040256), VFW_E_MONO_AUDIO_HW = unchecked((int)0x80040253), VFW_E_UNSUPPORTED_AUDIO = unchecked((int)0x8004025C), VFW_S_AUDIO_NOT_RENDERED = 0x00040258, VFW_E_NOT_FOUND = unchecked((int)0x80040216);
			QuartzTypeLib.FilgraphManager filMgr;
			try
			{
				filMgr = (QuartzTypeLib.FilgraphManager)Activator.CreateInstance(NativeMethods.GetTypeFromCLSID(new Guid(0xE436EBB3, 0x524F, 0x11CE, 0x9F, 0x53, 0x00, 0x20, 0xAF, 0x0B, 0xA7, 0x70) /*FilgraphManager*/));
				filMgr.RenderFile(_filePath);
			}
			catch (COMException e)
			{
				string message;
				switch (e.ErrorCode)
				{
					case VFW_E_NOT_FOUND:
						message = "An object or name was not found.";
						break;
					case VFW_E_NO_AUDIO_HARDWARE:
						message = "Cannot play back the audio stream: either no audio hardware is available or the hardware is not supported.";
						break;
					case VFW_E_UNSUPPORTED_AUDIO:
						message = "Cannot play back the audio stream: the audio format is not supported.";
						break;
					case VFW_S_AUDIO_NOT_RENDERED:
						message = "Cannot play back the audio stream: could not find a suitable renderer.";
						break;
					case VFW_E_MONO_AUDIO_HW:
						message = "Cannot change balance because audio device is monoaural only.";
						break;
					default:
						throw; 
				}
				throw new Exception(message, e);
			}
			// The Playing constructor enlists the playback before the task starts, so StopAll can
			// already reach it while it plays.
			var playingSound = new Playing(this, filMgr);
			Task.Factory.StartNew(o => PlayTask((Playing)o), playingSound);
			return playingSound;
		}

		/// <summary>
		/// The list is swapped for an empty one under the lock, and the stop calls run outside it,
		/// so Canceled handlers never run while the lock is held. Playbacks started afterwards go
		/// into the new list.
		/// </summary>
		public void StopAll()
		{
			LinkedList<Playing> allPlaying;
			lock (_playingSoundsListLock)
			{
				allPlaying = _playingSounds;
				_playingSounds = new LinkedList<Playing>();
			}
			foreach (var playing in allPlaying) playing.StopWhenReady();
		}

		public override string ToString()
		{
			return _fileName;
		}

		#endregion

		#region Embedded types

		private sealed class Playing : IPlaying
		{
			#region Events

			public event EventHandler Started, Completed, Canceled;

			void OnStarted(EventArgs e) { if (Started != null) Started(this, e); }

			void OnCompleted(EventArgs e) { if (Completed != null) Completed(this, e); }

			void OnCanceled(EventArgs e) { if (Canceled != null) Canceled(this, e); }

			#endregion

			#region Class properties

			public QuartzTypeLib.FilgraphManager Filgraph { get { return _filgraph; } }

			#endregion

			#region Instance variables

			LinkedListNode<Playing> _node;

			Sound _owner;

			QuartzTypeLib.FilgraphManager _filgraph;
			#endregion

			#region Constructors

			/// <summary>
			/// The node is kept so this playback can later unlink itself without searching the
			/// list.
			/// </summary>
			public Playing(Sound owner, QuartzTypeLib.FilgraphManager filgraph)
			{
				lock (owner._playingSoundsListLock) _node = owner._playingSounds.AddLast(this);
				_owner = owner;
				_filgraph = filgraph;
			}

			#endregion

			#region Instance methods

			public void RaiseStarted() { OnStarted(EventArgs.Empty); }

			public void RaiseCompleted() { OnCompleted(EventArgs.Empty); }

			public void RaiseCanceled() { OnCanceled(EventArgs.Empty); }

			/// <summary>
			/// Raises Canceled at once, without waiting for the graph to stop.
			/// </summary>
			public void StopWhenReady()
			{
				_filgraph.StopWhenReady();
				RaiseCanceled();
			}

			/// <summary>
			/// A null owner marks the object as already disposed, so a second call does nothing.
			/// Canceled is raised only if the graph was still held.
			/// </summary>
			public void Dispose()
			{
				if (_owner == null) return;
				if (_filgraph != null)
				{
					_filgraph.Stop();
					_filgraph = null;
					RaiseCanceled();
				}
				RemoveFromList();
				_owner = null;
			}

			public void RemoveFromList()
			{
				var owner = _owner;
				if (owner == null) return;
				lock (owner._playingSoundsListLock)
				{
					if (_node == null) return;
					// After StopAll has swapped lists, the node belongs to the detached list, so
					// it is only dropped from the current list when it is still in it.
					if (_node.List == owner._playingSounds) owner._playingSounds.Remove(_node);
					_node = null;
				}
			}

			#endregion
		}

		#endregion
	}
}
