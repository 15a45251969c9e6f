using System;

namespace BRINENOR.CALRAREN.Leasing {
	/// <summary>
	/// Defines a generic reference that can be leased from a lessee.
	/// </summary>
	public interface ILeasedReference : IEquatable<ILeasedReference>, IDisposable {
		/// <summary>
		/// The tenant being leased. Disposing the lease is the way to give it back, since the
		/// interface extends IDisposable.
		/// </summary>
		IReferenceTenant Reference {get;}
		/// <summary>
		/// The lessee that granted this lease and that receives it again when the lease is freed.
		/// </summary>
		IReferenceLessee Lessee {get;}
	}

	/// <summary>
	/// Defines a generic reference that can be leased from a lessee.
	/// </summary>
	/// <typeparam name="T">The type of the leased reference.</typeparam>
	public interface ILeasedReference<T> : IEquatable<ILeasedReference<T>>, IEquatable<ILeasedReference>, IDisposable where T : class, IReferenceTenant {
		/// <summary>
		/// Typed form of the tenant. T must be a class that implements IReferenceTenant.
		/// </summary>
		T Reference {get;}
		/// <summary>
		/// The lessee that granted the lease. It can be compared with the untyped form, since both
		/// equality interfaces are declared.
		/// </summary>
		IReferenceLessee Lessee {get;}
	}
}
