/*
 * A data-layer MxException that can carry an ErrorType code naming which data rule failed. Only
 * the three-argument constructor sets that code; the others leave it at its default.
 */
namespace Brinofen.Common.Exceptions
{
    using System;
    using System.Runtime.Serialization;

    [Serializable]
    public class MxDataException : MxException
    {
        /// <summary>
        /// Chains to the three-argument constructor with Unknown and no inner exception.
        /// </summary>
        public MxDataException()
            : this("Data Exception", ErrorType.Unknown, null)
        {

        }

        /// <summary>
        /// The one- and two-argument constructors leave _error at 0, which is Unknown.
        /// </summary>
        public MxDataException(string message)
            : base(message)
        {
        }

        public MxDataException(string message, Exception inner)
            : base(message, inner)
        {
        }

        /// <summary>
        /// Restores only base exception state, so Error reads as Unknown after this constructor.
        /// </summary>
        protected MxDataException(SerializationInfo info, StreamingContext context): 
            base(info, context)
        { }

        public MxDataException(string message, ErrorType error, Exception inner)
            : base(message, inner)
        {
            _error = error;
        }


        private ErrorType _error;
        public ErrorType Error
        {
            get { return _error; }
        }

        /// <summary>
        /// Apart from Unknown, values run from 50001 to 50010; callers compare Error against these
        /// names.
        /// </summary>
        public enum ErrorType
        {
            Unknown = 0,
            AddStoreAlreadyInExclusiveZone = 50001,
            ModifyZoneStoreAlreadyInExclusiveZone = 50002,
            ModifyZoneTypeStoreAlreadyInExclusiveZone = 50003,
            NoBankingForPeriod = 50004,
            DuplicateBankingRecordsForPeriod = 50005,
            ConversionAlreadyExists = 50006,
            BadgeNoAlreadyExists = 50007,
            RegisterIDNotUnique = 50008,
			CannotInsertCharacteristic = 50009,
			CannotDeleteCharacteristic = 50010
        }
    }
}
