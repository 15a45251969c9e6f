/*
 * Extension methods over T4 API objects that build WELVANIX instrument identifiers, trim market
 * descriptions, round tick counts and shut down loaders. The nested static classes each build,
 * once, accessors to non-public fields or properties by name, and every call shares them. An
 * identifier is made from a market's exchange, contract and market facets, the last using the
 * trimmed description. Closing a market loader cascades through its contract loader to its
 * exchange loader.
 */
using System;
using System.Linq;
using System.Security;
using System.Security.Permissions;
using T4;
using T4.API;
using T4.Messages;
using BRINENOR.CALRAREN;
using API = T4.API;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    [SuppressUnmanagedCodeSecurity]
    public static partial class T4Extensions
    {
        static class MarketMembers
        {
            /// <summary>
            /// Accessor for the market's moVTT field; GetVTT reads it to feed tick rounding.
            /// </summary>
            public static readonly TypeHelper.ExposedInstanceField<API.Market, VTT> moVTT = TypeHelper.ExposeInstanceField<API.Market, VTT>("moVTT");
        }
        static class OrderMembers
        {
            /// <summary>
            /// Accessor for the order's moUpdateMessage field, from which
            /// OrderUpdate.ResetFromOrder copies status, volumes and ticks.
            /// </summary>
            public static readonly TypeHelper.ExposedInstanceField<API.Order, MsgOrderUpdate> moUpdateMessage = TypeHelper.ExposeInstanceField<API.Order, MsgOrderUpdate>("moUpdateMessage");
        }
        static class ExchangeLoaderMembers
        {
            public static readonly TypeHelper.ExposedInstanceProperty<API.ExchangeLoader, API.ExchangeList> moExchanges = TypeHelper.ExposeInstanceProperty<API.ExchangeLoader, API.ExchangeList>("moExchanges");
        }
        static class ContractLoaderMembers
        {
            /// <summary>
            /// Used by ContractLoader.Close, so closing a contract loader also closes the exchange
            /// loader behind it.
            /// </summary>
            public static readonly TypeHelper.ExposedInstanceProperty<API.ContractLoader, API.ExchangeLoader> moExchangeLoader = TypeHelper.ExposeInstanceProperty<API.ContractLoader, API.ExchangeLoader>("moExchangeLoader");
            public static readonly TypeHelper.ExposedInstanceProperty<API.ContractLoader, API.ContractList> moContracts = TypeHelper.ExposeInstanceProperty<API.ContractLoader, API.ContractList>("moContracts");
        }
        static class MarketLoaderMembers
        {
            public static readonly TypeHelper.ExposedInstanceProperty<API.MarketLoader, API.ContractLoader> moContractLoader = TypeHelper.ExposeInstanceProperty<API.MarketLoader, API.ContractLoader>("moContractLoader");
            public static readonly TypeHelper.ExposedInstanceProperty<API.MarketLoader, API.MarketList> moMarkets = TypeHelper.ExposeInstanceProperty<API.MarketLoader, API.MarketList>("moMarkets");
        }

        public static InstrumentIdentifier GetIdentifier(this API.Market market)
        {
            if(market == null) throw new ArgumentNullException("market");
            // The identifier has three facets in order, exchange, contract and market, under the
            // "WELVANIX" source name.
            return new InstrumentIdentifier("WELVANIX", new[] { market.Exchange.GetFacetItem(), market.Contract.GetFacetItem(), market.GetFacetItem() });
        }

        /// <summary>
        /// Each public GetFacetItem checks for null, then hands off to a private Impl overload that
        /// does no check of its own.
        /// </summary>
        public static InstrumentIdentifier.Facet GetFacetItem(this API.Exchange exchange)
        {
            if(exchange == null) throw new ArgumentNullException("exchange");
            return exchange.GetFacetItemImpl();
        }
        public static InstrumentIdentifier.Facet GetFacetItem(this API.Contract contract)
        {
            if(contract == null) throw new ArgumentNullException("contract");
            return contract.GetFacetItemImpl();
        }
        public static InstrumentIdentifier.Facet GetFacetItem(this API.Market market) {
            if(market == null) throw new ArgumentNullException("market");
            return market.GetFacetItemImpl();
        }
        public static string GetTrimmedDescription(this API.Market market)
        {
            if(market == null) throw new ArgumentNullException("market");
            return market.GetTrimmedDescriptionImpl();
        }
        private static InstrumentIdentifier.Facet GetFacetItemImpl(this API.Exchange exchange)
        {
            return new InstrumentIdentifier.Facet(exchange.ExchangeID, exchange.Description);
        }
        private static InstrumentIdentifier.Facet GetFacetItemImpl(this API.Contract contract)
        {
            return new InstrumentIdentifier.Facet(contract.ContractID, contract.Description);
        }
        /// <summary>
        /// Pairs MarketID with the trimmed description, so for a non-package market the contract
        /// name is not repeated in the third facet.
        /// </summary>
        private static InstrumentIdentifier.Facet GetFacetItemImpl(this API.Market market)
        {
            return new InstrumentIdentifier.Facet(market.MarketID, market.GetTrimmedDescriptionImpl());
        }
        private static string GetTrimmedDescriptionImpl(this API.Market market)
        {
            string trimmedDescr = market.Description;
            // hack:  Market description for a package contract strips contract description from market name so strip this off again
            if(market.Contract.ContractType != ContractType.PKG)
                trimmedDescr = trimmedDescr.Substring(ChopMatchingFront(trimmedDescr, market.Contract.Description)).TrimStart();
            return trimmedDescr;
        }
        /// <summary>
        /// Passes the market's price code, denominator, numerator and the VTT read through the
        /// exposed field to PriceConversion, which does the rounding.
        /// </summary>
        public static int RoundTicksUp(this API.Market market, int piTicks)
        {
            return PriceConversion.RoundTicksUp(piTicks, market.PriceCode, market.Denominator, market.Numerator, market.GetVTT());
        }
        public static VTT GetVTT(this Market market)
        {
            return MarketMembers.moVTT[market];
        }
        public static MsgOrderUpdate GetUpdateMessage(this API.Order order)
        {
            return OrderMembers.moUpdateMessage[order];
        }
        /// <summary>
        /// The contract loader is closed before the market list is cleared, and that close in turn
        /// closes the exchange loader, so one call clears all three lists.
        /// </summary>
        public static void Close(this API.MarketLoader marketLoader)
        {
            MarketLoaderMembers.moContractLoader[marketLoader].Close(); // close any upstream subscriptions
            MarketLoaderMembers.moMarkets[marketLoader] = null; // hard unsubscribe
        }
        public static void Close(this API.ContractLoader contractLoader)
        {
            ContractLoaderMembers.moExchangeLoader[contractLoader].Close(); // close any upstream subscriptions
            ContractLoaderMembers.moContracts[contractLoader] = null; // hard unsubscribe
        }
        public static void Close(this API.ExchangeLoader exchangeLoader)
        {
            ExchangeLoaderMembers.moExchanges[exchangeLoader] = null; // hard unsubscribe
        }
        /// <summary>
        /// Returns how many leading characters of fullText to drop: the index of the first
        /// mismatch, or on a full match the prefix length plus one for the following separator,
        /// capped at fullText's length. "Cotton" against "Corn" gives 2; "Corn" against "Corn"
        /// gives min(5, 4) = 4, an empty result; an empty startText gives 1 for non-empty text.
        /// </summary>
        static int ChopMatchingFront(string fullText, string startText)
        {
            for(int i = 0; i < startText.Length; i++)
                if(i >= fullText.Length || fullText[i] != startText[i]) return i;
            return Math.Min(startText.Length + 1, fullText.Length);
        }
    }
}
