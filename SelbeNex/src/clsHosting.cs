/*
 * Declares clsHosting, an empty class with no members.
 */
using Nancy.Hosting.Self;
using System.Runtime.Serialization.Json;
using Nancy.Json;
using LINKAGECENTER;

namespace SelbeNex
{
    class clsHosting
    {

    }
}
