using System;

namespace RallaVik.DMF.ServiceTypes {
    
    /// <summary>
    /// Тhrown when the product is unlicensed.
    /// </summary>
    public class InvalidLicenceException : Exception {

        /// <summary>
        /// Message passes unchanged to Exception; no inner exception is kept.
        /// </summary>
        public InvalidLicenceException( String message ) : base( message ) {
        }
    }
}
