/*
 * Orders Price values in one of two modes fixed at construction: by their decimal value, or by
 * their text using StrCmpLogicalW. The object overload unpacks both arguments into Price and
 * delegates to the typed overload, so both interfaces give the same order.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Security;
using BRINENOR.GK3.Enumeration;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3 {
    [SuppressUnmanagedCodeSecurity]
    public class PriceComparer : IComparer<Price>, IComparer {
        private readonly PriceDisplayMode _priceDisplayMode;

        public PriceComparer(PriceDisplayMode priceDisplayMode) {
            // Only the two modes the typed Compare switches on are accepted, so an out-of-range
            // enum value fails here rather than at comparison time.
            if (priceDisplayMode != PriceDisplayMode.Native && priceDisplayMode != PriceDisplayMode.Decimal) {
                throw new InvalidEnumArgumentException("priceDisplayMode", (int)priceDisplayMode, typeof(PriceDisplayMode));
            }

            _priceDisplayMode = priceDisplayMode;
        }

        #region IComparer Members

        public int Compare(object x, object y) {
            // as Price? yields null both for a null argument and for any object that is not a
            // boxed Price, so either case throws.
            var xprice = x as Price?;
            var yprice = y as Price?;
            if (!xprice.HasValue) {
                throw new ArgumentException(string.Format("x not of type {0}", typeof(Price).FullName), "x");
            }
            if (!yprice.HasValue) {
                throw new ArgumentException(string.Format("y not of type {0}", typeof(Price).FullName), "y");
            }

            return Compare(xprice.Value, yprice.Value);
        }

        #endregion

        #region IComparer<Price> Members

        public int Compare(Price x, Price y) {
            switch (_priceDisplayMode) {
                case PriceDisplayMode.Decimal:
                    return x.Decimal.CompareTo(y.Decimal);

                case PriceDisplayMode.Native:
                    // A null string sorts before any non-null string, and two null strings compare
                    // equal.
                    var xstr = x.String;
                    if (xstr == null) {
                        return (y.String == null)
                            ? 0
                            : -1;
                    }
                    
                    var ystr = y.String;
                    if (ystr == null) {
                        return 1;
                    }
                    // StrCmpLogicalW compares runs of digits by numeric value and ignores case, so
                    // "9" sorts before "10".
                    return NativeMethods.StrCmpLogicalW(xstr, ystr);
            }

            throw new InvalidOperationException("Unreachable code reached");
        }

        #endregion
    }
}
