using System.Collections.Generic;

namespace BRINENOR.CALRAREN
{
	/// <summary>
	/// Public interface for IInstrumentFacetConsumer
	/// </summary>
    [System.Security.SuppressUnmanagedCodeSecurity]
	public interface IInstrumentFacetConsumer
	{
		/// <summary>
		/// Consume items from the result of a GetInstrumentFacet call
		/// </summary>
		/// <param name="facet">Facet consumed on</param>
		/// <param name="items">Items found</param>
		void Consume(InstrumentFacet facet, IEnumerable<InstrumentIdentifier.Facet> items);

		/// <summary>
		/// Handle completion of the facet
		/// </summary>
		/// <param name="facet">Facet completed</param>
		void Completed(InstrumentFacet facet);
	}
}
