/*
 * Keeps a remoting lease alive: it registers as sponsor when constructed, answers each renewal
 * with a fixed span (five minutes by default), and unregisters on Dispose or finalization.
 */
using System;
using System.Runtime.Remoting.Lifetime;

namespace BRINENOR {
[Serializable]
public sealed class RefSponsor : ISponsor, IDisposable {
	public RefSponsor(ILease lease, TimeSpan timespan) {
		if (lease == null)
			throw new ArgumentNullException("lease");
		_lease = lease;
		_timespan = timespan;
		_lease.Register(this);
	}

	public RefSponsor(ILease lease) : this(lease, TimeSpan.FromMinutes(5)) { }

	~RefSponsor() {
		Dispose();
	}

	public void Dispose() {
		if (_lease == null) {
			return;
		}
		// Unregister sponsor.
		try {
			_lease.Unregister(this);
		} catch {
		}
		// Clearing the lease makes repeat Dispose calls return early.
		_lease = null;

		GC.SuppressFinalize(this);
	}

	public TimeSpan Renewal(ILease lease) {
		return _timespan;
	}

	private ILease _lease;
	private TimeSpan _timespan;
}
}
