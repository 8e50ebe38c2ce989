/*
 * Defines a server model created under a fixed key, with a client id and a start and stop date.
 * Each is registered as an ID-numbered property in the base Properties collection.
 */
using System;

using Norrilia.Languages;
using Norrilia.Readers;
using LORDATIX.Properties;

namespace Norrilia.Common
{
    public class PavelinkModel : ServerBase
    {
        /// <summary>
        /// Passed to the base constructor as this model's key.
        /// </summary>
        private const string _key = "7";

        #region Enums

        /// <summary>
        /// Members start at 1 and supply the property IDs; Timezone has ID 4 but no property is
        /// created for it here.
        /// </summary>
        private enum eProperty
        {
            ClientId = 1,
            StartDate,
            StopDate,
            Timezone
        };

        #endregion

        #region Create

        /// <summary>
        /// Initializes a new instance of the <see cref="PavelinkModel"/> class.
        /// </summary>
        public PavelinkModel() : base(_key)
        {
            ClientId = new TGString((int)eProperty.ClientId, "ClientId");
            Properties.Add(ClientId);

            StartDate = new TGDateTime((int)eProperty.StartDate, "StartDate");
            Properties.Add(StartDate);

            StopDate = new TGDateTime((int)eProperty.StopDate, "StopDate");
            Properties.Add(StopDate);

            // Both dates start as today's local date with no time part, so a new model starts and
            // stops on the same day.
            StartDate.SetValue(DateTime.Now.Date);
            StopDate.SetValue(DateTime.Now.Date);
        }

        #endregion

        #region Member Properties


        /// <summary>
        /// Get-only and assigned once in the constructor, so these are the same instances held in
        /// Properties.
        /// </summary>
        public TGString ClientId
        {
            get;
        }

        public TGDateTime StartDate
        {
            get;
        }

        public TGDateTime StopDate
        {
            get;
        }

        #endregion

    }
}
