using System.Collections.Generic;
using BRINENOR.CALRAREN;

namespace BRINENOR.SpreadBandit
{
	public sealed partial class SpreadBanditCore
	{
		/// <summary>
		/// Starts the engine. globalLog takes what the whole program should hear of it,
		/// spreadBanditLog the engine's own account of its quotes, hedges and fills.
		/// </summary>
		public unsafe SpreadBanditCore(ILog globalLog, ILog spreadBanditLog)
		{
			_globalLog = globalLog;
			_spreadBanditLog = spreadBanditLog;
			_nativeCore = Module1.@new<Native.SpreadBanditCore>();
			_nativeCore->Spreads = Module1.Root( new List<SpreadInstrument>() );
			_globalLog.Info( "SpreadBandit started" );
		}

		internal ILog SpreadBanditLog
		{
			get { return _spreadBanditLog; }
		}

		private unsafe List<SpreadInstrument> Spreads
		{
			get { return _nativeCore == null ? null : (List<SpreadInstrument>)Module1.Target( _nativeCore->Spreads ); }
		}

		internal void Add(SpreadInstrument spread)
		{
			var spreads = Spreads;
			if( spreads != null )
				lock( spreads )
					spreads.Add( spread );
		}

		internal void Remove(SpreadInstrument spread)
		{
			var spreads = Spreads;
			if( spreads != null )
				lock( spreads )
					spreads.Remove( spread );
		}
	}
}
