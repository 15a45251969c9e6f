/*
 * Routes lists of instrument facet items from a producer to the consumers subscribed to each
 * facet. An InstrumentFacet holds descriptive data and passes Subscribe and Unsubscribe on to the
 * producer it was built with, so callers never reach the producer directly. The producer keeps one
 * consumer set per facet. Subscribe registers a consumer and at once pushes the items currently
 * available to it, while Produce and Completed later fan out to every consumer in that facet's
 * set. Facets are keyed by their Basis alone, so two facets with equal bases share one consumer
 * set.
 */
using Nito.Async;
using System;
using System.Collections.Generic;
using System.Security;

namespace BRINENOR.CALRAREN
{
    /// <summary>
    /// A facet of a specific instrument returned by an adapter
    /// </summary>
    [SuppressUnmanagedCodeSecurity]
    [Serializable]
    public class InstrumentFacet
    {
        private readonly InstrumentFacetProducer _instrumentFacetProducer;
        private InstrumentIdentifier _basis;

        public AdapterInfo AdapterInfo { get; private set; }

        public string Name { get; private set; }

        public InstrumentIdentifier Basis
        {
            get { return _basis; }
        }

        public bool IsInstrument { get; private set; }

        public string NamePlural { get; private set; }

        public InstrumentFacet(
            AdapterInfo adapterInfo,
            string name,
            string namePlural,
            InstrumentIdentifier basis,
            InstrumentFacetProducer instrumentFacetProducer,
            bool isInstrument)
        {
            AdapterInfo = adapterInfo;
            Name = name;
            NamePlural = namePlural;
            _basis = basis;
            _instrumentFacetProducer = instrumentFacetProducer;
            IsInstrument = isInstrument;
        }

        public void Subscribe(IInstrumentFacetConsumer instrumentFacetConsumer)
        {
            _instrumentFacetProducer.Subscribe(this, instrumentFacetConsumer);
        }

        public void Unsubscribe(IInstrumentFacetConsumer instrumentFacetConsumer)
        {
            _instrumentFacetProducer.Unsubscribe(this, instrumentFacetConsumer);
        }

        /// <summary>
        /// Hash and equality use only the basis; name, plural, adapter and producer play no part. A
        /// facet built again with the same basis therefore finds the consumers registered under the
        /// first one.
        /// </summary>
        public override int GetHashCode()
        {
            return _basis.GetHashCode();
        }

        public override bool Equals(object obj)
        {
            var insFacet = obj as InstrumentFacet;

            return insFacet != null && _basis.Equals(insFacet._basis);
        }
    }

    [SuppressUnmanagedCodeSecurity]
    public abstract class InstrumentFacetProducer
    {
        /// <summary>
        /// There is one set per facet, and a set stays in the map, possibly empty, after its last
        /// consumer unsubscribes.
        /// </summary>
        private readonly Dictionary<InstrumentFacet, HashSet<IInstrumentFacetConsumer>> _facetConsumers
            = new Dictionary<InstrumentFacet, HashSet<IInstrumentFacetConsumer>>();

        public abstract InstrumentIdentifier.Facet[] GetAvailableItems(InstrumentFacet facet, IInstrumentFacetConsumer instrumentFacetConsumer);

        public void Produce(InstrumentFacet facet, IEnumerable<InstrumentIdentifier.Facet> items)
        {
            HashSet<IInstrumentFacetConsumer> facetConsumers;
            // Facets that nobody has subscribed to are ignored silently.
            if (!_facetConsumers.TryGetValue(facet, out facetConsumers))
                return;

            foreach (var facetConsumer in facetConsumers)
            {
                facetConsumer.Consume(facet, items);
            }
        }

        public void Completed(InstrumentFacet facet)
        {
            HashSet<IInstrumentFacetConsumer> facetConsumers;
            if (!_facetConsumers.TryGetValue(facet, out facetConsumers))
                return;

            foreach (var facetConsumer in facetConsumers)
            {
                facetConsumer.Completed(facet);
            }
        }

        public void Subscribe(InstrumentFacet facet, IInstrumentFacetConsumer instrumentFacetConsumer)
        {
            // Subscribing the same consumer twice leaves a single entry in the set, but the
            // initial items below are still delivered to it again.
            var facetConsumers = _facetConsumers.GetOrAdd(facet, new HashSet<IInstrumentFacetConsumer>());
            facetConsumers.Add(instrumentFacetConsumer);
            // Only the new consumer receives this snapshot from GetAvailableItems; the facet's
            // other subscribers are not called here.
            instrumentFacetConsumer.Consume(facet, GetAvailableItems(facet, instrumentFacetConsumer));
        }

        public void Unsubscribe(InstrumentFacet facet, IInstrumentFacetConsumer instrumentFacetConsumer)
        {
            HashSet<IInstrumentFacetConsumer> facetConsumers;
            if (!_facetConsumers.TryGetValue(facet, out facetConsumers))
                return;
            facetConsumers.Remove(instrumentFacetConsumer);
        }
    }
}
