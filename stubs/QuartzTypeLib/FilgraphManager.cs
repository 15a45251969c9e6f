// Stand-in for the media player COM class that the program's Sound plays event sounds with
// (QuartzTypeLib.FilgraphManager). There is no COM here, so it is a managed class, found by its class
// id, that plays a WAV file with the framework's own SoundPlayer. Only the members that Sound calls
// are here; written from those calls.
using System;
using System.IO;
using System.Media;
using System.Runtime.InteropServices;
using System.Threading;

namespace QuartzTypeLib
{
	[Guid("E436EBB3-524F-11CE-9F53-0020AF0BA770")]
	public class FilgraphManager : IMediaEvent
	{
		const int EC_COMPLETE = 1, EC_USERABORT = 2, VFW_E_NOT_FOUND = unchecked((int)0x80040216),
			VFW_E_UNSUPPORTED_AUDIO = unchecked((int)0x8004025C), VFW_E_NO_AUDIO_HARDWARE = unchecked((int)0x80040256);

		readonly ManualResetEvent _done = new ManualResetEvent(false);
		SoundPlayer _player;
		int _eventCode;
		int _length;

		/// <summary>Loads the file, failing as the media player does when it is missing or not a sound it can play.</summary>
		public void RenderFile(string fileName)
		{
			if (!File.Exists(fileName))
				throw new COMException("File not found: " + fileName, VFW_E_NOT_FOUND);
			var player = new SoundPlayer(fileName);
			try
			{
				player.Load();
			}
			catch (InvalidOperationException e)
			{
				throw new COMException(e.Message, VFW_E_UNSUPPORTED_AUDIO);
			}
			_player = player;
			// The sound's length in milliseconds, from the byte rate in the WAV header, and a little more.
			var header = new byte[32];
			using (var file = File.OpenRead(fileName)) file.Read(header, 0, header.Length);
			int byteRate = BitConverter.ToInt32(header, 28);
			_length = byteRate > 0 ? (int)(new FileInfo(fileName).Length * 1000 / byteRate) + 200 : 0;
		}

		/// <summary>Plays on a thread of its own; WaitForCompletion returns when it has played or been stopped.</summary>
		public void Run()
		{
			_done.Reset();
			var thread = new Thread(() =>
			{
				int code = EC_COMPLETE;
				try
				{
					_player.PlaySync();
				}
				catch (Exception)
				{
					code = VFW_E_NO_AUDIO_HARDWARE;
				}
				Finish(code);
			}) { IsBackground = true, Name = "Sound" };
			thread.Start();
			// Mono's player never ends a play where there is no sound device, so a play is ended
			// once the sound has had its length.
			ThreadPool.RegisterWaitForSingleObject(_done, (state, timedOut) =>
			{
				if (!timedOut) return;
				_player.Stop();
				Finish(EC_COMPLETE);
			}, null, _length, true);
		}

		public void Stop()
		{
			if (_player != null) _player.Stop();
			Finish(EC_USERABORT);
		}

		public void StopWhenReady()
		{
			Stop();
		}

		public void WaitForCompletion(int msTimeout, out int pEvCode)
		{
			_done.WaitOne(msTimeout);
			pEvCode = _eventCode;
		}

		void Finish(int code)
		{
			lock (_done)
			{
				if (_done.WaitOne(0)) return;
				_eventCode = code;
				_done.Set();
			}
		}
	}
}
