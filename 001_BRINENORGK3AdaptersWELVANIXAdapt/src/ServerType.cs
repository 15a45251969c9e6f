/*
 * Two server choices: display order 0 and 1, underlying values 1 and 2.
 */
using System.Security.Cryptography;
using System.Windows;
using T4.API;
using BRINENOR.CALRAREN;

namespace BRINENOR.GK3.Adapters.WELVANIX_Adapter
{
    internal enum ServerType
    {
        [EnumField(0)]
        Production = 1,
        [EnumField(1)]
        Simulator = 2
    };
}
