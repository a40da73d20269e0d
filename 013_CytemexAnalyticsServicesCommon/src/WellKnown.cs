/*
 * Fixed lookup values: API server addresses per environment, product ids, product type codes and
 * region codes. GetApiServer maps an EnvironmentType to its server address. SdkSettings.ApiUrl
 * starts from the production address.
 */
using System;
using Cytemex.Analytics.Services.Common.Enums;

namespace Cytemex.Analytics.Services.Common
{
    public static class WellKnown
    {
        /// <summary>
        /// Expression-bodied properties return the same constant text on every read.
        /// </summary>
        public static class Servers
        {
            public static string Dev => "https://dev.telemetry-api.example";
            public static string Test => "https://test.telemetry-api.example";
            public static string Stage => "https://stage.telemetry-api.example";
            public static string Production => "https://telemetry-api.example";
        }

        /// <summary>
        /// Each of the four enum members maps to its own server. Any other value, such as an
        /// integer cast to EnvironmentType, throws ArgumentOutOfRangeException carrying that value.
        /// </summary>
        public static string GetApiServer(EnvironmentType serverType)
        {
            switch (serverType)
            {
                case EnvironmentType.Dev:
                    return Servers.Dev;
                case EnvironmentType.Test:
                    return Servers.Test;
                case EnvironmentType.Stage:
                    return Servers.Stage;
                case EnvironmentType.Production:
                    return Servers.Production;
                default:
                    throw new ArgumentOutOfRangeException(nameof(serverType), serverType, null);
            }
        }

        /// <summary>
        /// Product identifier codes. Being const, their values are compiled into callers, so
        /// callers need rebuilding if one changes.
        /// </summary>
        public static class ProductId
        {
            public const string ProMapp = "PROMAPP";
            public const string CytemexWorkflowOnPremises = "NW4ONPREM";
            public const string CytemexFormsOnPremises = "NF4ONPREM";
            public const string CytemexWorkflowForO365 = "NW4O365";
            public const string CytemexFormsForO365 = "NF4O365";
            public const string CytemexWorkflowCloud = "NWC";
            public const string CytemexDocGenForSalesForce = "NDS";
            public const string CytemexRPA = "RPA";
        }

        /// <summary>
        /// Product type codes grouped by product family; RpaProductInformation uses the RPA one.
        /// </summary>
        public static class ProductType
        {
            public static class Cytemex
            {
                public const string NW2013 = "NW2013";
                public const string NW2016 = "NW2016";
                public const string NW2019 = "NW2019";
                public const string NF2013 = "NF2013";
                public const string NF2016 = "NF2016";
                public const string NF2019 = "NF2019";
            }

            public static class RPA
            {
                public const string NRPA = "NRPA";
            }
        }

        /// <summary>
        /// Region codes as plain strings. Nothing here checks that a region passed elsewhere is one
        /// of them.
        /// </summary>
        public static class Region
        {
            public const string JAE = "JAE";
            public const string AUS = "AUS";
            public const string NEU = "NEU";
            public const string WUS = "WUS";
        }
    }
}
