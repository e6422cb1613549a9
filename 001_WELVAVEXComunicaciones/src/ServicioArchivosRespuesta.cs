/*
 * Turns blob-storage error codes and a few whole failure messages into Spanish user messages, and
 * holds the fixed result strings that the blob and FTP classes return. The public constants are
 * the plain-string results those classes hand back, so callers find out what happened by comparing
 * a returned string with them. The private constants are blob-service error code names whose only
 * use is as switch labels. ObtenerMensajeDeRespuestaDeAzure keeps no state and needs no call
 * order. The blob class feeds it the error code of each RequestFailedException it catches.
 */
namespace WELVAVEX.Comunicaciones
{
    public static class ServicioArchivosRespuesta
    {
        #region CONSTANTS - RESPUESTAS PERSONALIZADAS
        /// <summary>
        /// These are const, so their values are compiled into every assembly that references them,
        /// and changing a text needs those callers rebuilt too. ParametrosIncompletos is also a
        /// label in the translator's switch, so sending it back through
        /// ObtenerMensajeDeRespuestaDeAzure returns the shorter "La solicitud no se puede
        /// procesar." instead of this sentence.
        /// </summary>
        public const string ParametrosIncompletos = "Parámetros incompletos, la solicitud no se pudo procesar";
        /// <summary>
        /// Returned on success by the blob upload and delete methods and by FTP folder creation,
        /// upload and delete. Callers test success by comparing with this exact text, so changing
        /// its value changes that contract. It is not a switch case, so translating it returns it
        /// unchanged.
        /// </summary>
        public const string Correcto = "Correcto";
        /// <summary>
        /// Returned by the blob upload when UploadBlob completed without an exception but the
        /// following Exists check did not find the blob under the same name.
        /// </summary>
        public const string ArchivoFalloCarga = "El archivo no se pudo cargar correctamente.";
        public const string CredencialesIncompletas = "Los parámetros para consumir Azure están incompletos.";

        /// <summary>
        /// These two are short tokens rather than sentences. TFTP returns them when the file or
        /// folder is already on the server and the upload or creation is skipped. They have no case
        /// in the translator, so they pass through it unchanged.
        /// </summary>
        public const string ArchivoYaExisteFTP = "ArchivoExiste";
        /// <summary>
        /// Returned by the blob download as well when the blob does not exist, so both back ends
        /// report a missing file with this one text.
        /// </summary>
        public const string ArchivoNoExisteFTP = "El archivo no existe";
        public const string CarpetaYaExisteFTP = "CarpetaExiste";

        /// <summary>
        /// Used as the starting value of the blob download result. It is also a switch label that
        /// maps to the generic "try again later" message.
        /// </summary>
        public const string Vacio = "";

        #endregion

        #region CONSTANTS - RESPUESTAS DE AZURE

        /// <summary>
        /// Each value spells a blob-service error code name exactly. The switch compares with
        /// exact, case-sensitive string equality, so any change in spelling or casing stops the
        /// match, and the raw code then falls through to default. They are private, so only the
        /// translator below can use them.
        /// </summary>
        private const string AuthenticationFailed = "AuthenticationFailed";
        private const string AppendPositionConditionNotMet = "AppendPositionConditionNotMet";
        private const string BlobAlreadyExists = "BlobAlreadyExists";
        private const string BlobImmutableDueToLegalHold = "BlobImmutableDueToLegalHold";
        private const string BlobImmutableDueToPolicy = "BlobImmutableDueToPolicy";
        private const string BlobNotFound = "BlobNotFound";
        private const string BlobOverwritten = "BlobOverwritten";
        private const string BlobTierInadequateForContentLength = "BlobTierInadequateForContentLength";
        private const string BlockCountExceedsLimit = "BlockCountExceedsLimit";
        private const string BlockListTooLong = "BlockListTooLong";
        private const string CannotChangeToLowerTier = "CannotChangeToLowerTier";
        private const string CannotVerifyCopySource = "CannotVerifyCopySource";
        private const string ContainerAlreadyExists = "ContainerAlreadyExists";
        private const string ContainerBeingDeleted = "ContainerBeingDeleted";
        private const string ContainerDisabled = "ContainerDisabled";
        private const string ContainerHasLegalHold = "ContainerHasLegalHold";
        private const string ContainerImmutabilityPolicyLocked = "ContainerImmutabilityPolicyLocked";
        private const string ContainerNotFound = "ContainerNotFound";
        private const string ContentLengthLargerThanTierLimit = "ContentLengthLargerThanTierLimit";
        private const string CopyAcrossAccountsNotSupported = "CopyAcrossAccountsNotSupported";
        private const string CopyIdMismatch = "CopyIdMismatch";
        private const string DirectorySasNotSupportedVersion = "DirectorySasNotSupportedVersion";
        private const string FeatureVersionMismatch = "FeatureVersionMismatch";
        private const string IncrementalCopyBlobMismatch = "IncrementalCopyBlobMismatch";
        private const string IncrementalCopyOfEarlierVersionSnapshotNotAllowed = "IncrementalCopyOfEarlierVersionSnapshotNotAllowed";
        private const string IncrementalCopySourceMustBeSnapshot = "IncrementalCopySourceMustBeSnapshot";
        private const string InfiniteLeaseDurationRequired = "InfiniteLeaseDurationRequired";
        private const string InvalidBlobOrBlock = "InvalidBlobOrBlock";
        private const string InvalidBlobTier = "InvalidBlobTier";
        private const string InvalidBlobType = "InvalidBlobType";
        private const string InvalidBlockId = "InvalidBlockId";
        private const string InvalidBlockList = "InvalidBlockList";
        private const string InvalidOperation = "InvalidOperation";
        private const string InvalidPageRange = "InvalidPageRange";
        private const string InvalidSourceBlobType = "InvalidSourceBlobType";
        private const string InvalidSourceBlobUrl = "InvalidSourceBlobUrl";
        private const string InvalidVersionForPageBlobOperation = "InvalidVersionForPageBlobOperation";
        private const string LeaseAlreadyPresent = "LeaseAlreadyPresent";
        private const string LeaseAlreadyBroken = "LeaseAlreadyBroken";
        private const string LeaseIdMismatchWithBlobOperation = "LeaseIdMismatchWithBlobOperation";
        private const string LeaseIdMismatchWithLeaseOperation = "LeaseIdMismatchWithLeaseOperation";
        private const string LeaseIdMissing = "LeaseIdMissing";
        private const string LeaseIsBreakingAndCannotBeAcquired = "LeaseIsBreakingAndCannotBeAcquired";
        private const string LeaseIsBreakingAndCannotBeChanged = "LeaseIsBreakingAndCannotBeChanged";
        private const string LeaseIsBrokenAndCannotBeRenewed = "LeaseIsBrokenAndCannotBeRenewed";
        private const string LeaseLost = "LeaseLost";
        private const string LeaseNotPresentWithBlobOperation = "LeaseNotPresentWithBlobOperation";
        private const string LeaseNotPresentWithContainerOperation = "LeaseNotPresentWithContainerOperation";
        private const string LeaseNotPresentWithLeaseOperation = "LeaseNotPresentWithLeaseOperation";
        private const string MaxBlobSizeConditionNotMet = "MaxBlobSizeConditionNotMet";
        private const string NoPendingCopyOperation = "NoPendingCopyOperation";
        private const string OperationNotAllowedOnIncrementalCopyBlob = "OperationNotAllowedOnIncrementalCopyBlob";
        private const string PendingCopyOperation = "PendingCopyOperation";
        private const string PreviousSnapshotCannotBeNewer = "PreviousSnapshotCannotBeNewer";
        private const string PreviousSnapshotNotFound = "PreviousSnapshotNotFound";
        private const string PreviousSnapshotOperationNotSupported = "PreviousSnapshotOperationNotSupported";
        private const string QueryParameterSddInvalid = "QueryParameterSddInvalid";
        private const string QueryParameterSasMandatory = "QueryParameterSasMandatory";
        private const string SequenceNumberConditionNotMet = "SequenceNumberConditionNotMet";
        private const string SequenceNumberIncrementTooLarge = "SequenceNumberIncrementTooLarge";
        private const string SnapshotCountExceeded = "SnapshotCountExceeded";
        private const string SnapshotOperationRateExceeded = "SnapshotOperationRateExceeded";
        private const string SnapshotsPresent = "SnapshotsPresent";
        private const string SourceConditionNotMet = "SourceConditionNotMet";
        private const string SystemInUse = "SystemInUse";
        private const string TargetConditionNotMet = "TargetConditionNotMet";
        private const string UnauthorizedBlobOverwrite = "UnauthorizedBlobOverwrite";
        private const string UnsupportedHeader = "UnsupportedHeader";
        private const string BlobBeingRehydrated = "BlobBeingRehydrated";
        private const string BlobArchived = "BlobArchived";
        private const string BlobNotArchived = "BlobNotArchived";
        /// <summary>
        /// These two are whole exception message texts, not error codes, and they match only when
        /// the input equals the entire text. For example, TFTP catches a rejected FTP login and
        /// returns ex.Message; if that message is exactly this 530 text, forwarding it here gives
        /// the FTP login message. Any other wording, such as a localized runtime message or extra
        /// text, reaches default and comes back as it was.
        /// </summary>
        private const string CredencialesIncorrectas = "The remote server returned an error: (530) Not logged in.";
        private const string CredencialesAZURE = "Unable to cast object of type 'System.AggregateException' to type 'Azure.RequestFailedException'.";
        #endregion

        /// <summary>
        /// Maps one code or message to its Spanish text through a single switch, with no lookups or
        /// side effects. Example: "BlobNotFound" returns "No se encontró el Blob específico.",
        /// while an unknown "SomethingNew" returns "SomethingNew". A null input matches no case
        /// label, because none is null and the Vacio label is a real string. It therefore reaches
        /// default and comes back as null.
        /// </summary>
        public static string ObtenerMensajeDeRespuestaDeAzure(string pRespuesta)
        {
            // C# requires switch labels to be distinct constants. Any two constants used here with
            // the same text, private codes or public results alike, would stop the code from
            // compiling. So a new label must hold text no other label has, and the order of the
            // cases has no effect on which message is chosen.
            switch (pRespuesta)
            {
                // The URL this refers to is the one given to TAzureBlobStorage. That class splits
                // it at '?' into the container address and the SAS token, so a token the service
                // rejects shows up through this code.
                case AuthenticationFailed:
                    return "Problema al autentificar, validar URL de conexión";
                case AppendPositionConditionNotMet:
                    return "No se cumplió la condición de posición de adición especificada.";
                case BlobAlreadyExists:
                    return "El archivo específico ya existe.";
                case BlobImmutableDueToLegalHold:
                    return "Esta operación no está permitida porque el blob es inmutable debido a una o más retenciones legales.";
                case BlobImmutableDueToPolicy:
                    return "Esta operación no está permitida porque el blob es inmutable debido a una política.";
                case BlobNotFound:
                    return "No se encontró el Blob específico.";
                case BlobOverwritten:
                    return "El blob se ha vuelto a crear desde que se tomó la instantánea anterior.";
                case BlobTierInadequateForContentLength:
                    return "El límite de tamaño del nivel de blob especificado no puede ser inferior a la longitud del contenido.";
                case BlockCountExceedsLimit:
                    return "El conteo de bloques no comprometidos no puede exceder el límite máximo de 50,000 a 100,000 bloques.";
                case BlockListTooLong:
                    return "La lista de bloqueo no puede contener más de 50.000 bloques.";
                case CannotChangeToLowerTier:
                    return "Ya se ha establecido explícitamente un nivel de blob superior.";
                case CannotVerifyCopySource:
                    return "No se pudo verificar la fuente de la copia dentro del tiempo especificado. Examine el código de estado HTTP y el mensaje para obtener más información sobre el error.";
                case ContainerAlreadyExists:
                    return "El contenedor especificado ya existe.";
                case CopyIdMismatch:
                    return "El contenedor especificado se está eliminando.";
                case DirectorySasNotSupportedVersion:
                    return "Directorio SAS no es compatible con esta versión.";
                case ContainerBeingDeleted:
                    return "El contenedor especificado se está eliminando.";
                case ContainerDisabled:
                    return "El contenedor especificado ha sido deshabilitado por el administrador.";
                case ContainerHasLegalHold:
                    return "No se permite la operación solicitada ya que el contenedor tiene una o más retenciones legales.";
                case ContainerImmutabilityPolicyLocked:
                    return "La operación solicitada no está permitida ya que el contenedor tiene una política de inmutabilidad bloqueada.";
                case ContainerNotFound:
                    return "El contenedor no se encontró";
                case CopyAcrossAccountsNotSupported:
                    return "La cuenta de origen de la copia y la cuenta de destino deben ser las mismas.";
                case FeatureVersionMismatch:
                    return "La operación para AppendBlob requiere al menos la versión 2015-02-21.";
                case IncrementalCopyBlobMismatch:
                    return "El blob de origen especificado es diferente del origen de copia del blob de copia incremental existente.";
                case IncrementalCopyOfEarlierVersionSnapshotNotAllowed:
                    return "La instantánea especificada es anterior a la última instantánea copiada en el blob de copia";
                case IncrementalCopySourceMustBeSnapshot:
                    return "La instantánea especificada es anterior a la última instantánea copiada en el blob de copia incremental.";
                case InfiniteLeaseDurationRequired:
                    return "El ID de arrendamiento coincidió, pero el arrendamiento especificado debe ser un arrendamiento de duración infinita.";
                case InvalidBlobOrBlock:
                    return "El contenido del bloque o blob especificado no es válido.";
                case InvalidBlobTier:
                    return "El nivel de blob especificado no es válido.";
                case InvalidBlobType:
                    return "El tipo de blob no es válido para esta operación.";
                case InvalidBlockId:
                    return "El ID de bloque especificado no es válido. El ID del bloque debe estar codificado en Base64.";
                case InvalidBlockList:
                    return "La lista de bloqueo especificada no es válida.";
                case InvalidOperation:
                    return "Operación no válida contra una instantánea de blob.";
                case InvalidPageRange:
                    return "El intervalo de páginas especificado no es válido.";
                case InvalidSourceBlobType:
                    return "El tipo de blob de origen de la copia no es válido para esta operación.";
                case InvalidSourceBlobUrl:
                    return "La URL de origen para la solicitud de copia incremental debe ser una URL de blob de Azure Storage válida.";
                case InvalidVersionForPageBlobOperation:
                    return "Todas las operaciones en blobs en páginas requieren al menos la versión 2009-09-19.";
                case LeaseAlreadyPresent:
                    return "Ya hay un contrato de arrendamiento presente.";
                case LeaseAlreadyBroken:
                    return "El contrato de arrendamiento ya se ha roto y no se puede romper de nuevo.";
                case LeaseIdMismatchWithBlobOperation:
                    return "El identificador de concesión especificado no coincide con el identificador de concesión del blob.";
                case LeaseIdMismatchWithLeaseOperation:
                    return "El identificador de concesión especificado no coincidía con el identificador de concesión del blob/contenedor.";
                case LeaseIdMissing:
                    return "Actualmente hay una concesión en el blob/contenedor y no se especificó ningún identificador de concesión en la solicitud.";
                case LeaseIsBreakingAndCannotBeAcquired:
                    return "El ID de arrendamiento coincide, pero el arrendamiento se encuentra actualmente en estado de interrupción y no se puede adquirir hasta que se rompa.";
                case LeaseIsBreakingAndCannotBeChanged:
                    return "El ID de arrendamiento coincide, pero el arrendamiento se encuentra actualmente en estado de ruptura y no se puede cambiar.";
                case LeaseIsBrokenAndCannotBeRenewed:
                    return "El ID de la concesión coincide, pero la concesión se ha interrumpido explícitamente y no se puede renovar.";
                case LeaseLost:
                    return "El ID de la concesión coincide, pero la concesión se ha interrumpido explícitamente y no se puede renovar.";
                case LeaseNotPresentWithBlobOperation:
                    return "Actualmente no hay ninguna concesión en el blob.";
                case LeaseNotPresentWithContainerOperation:
                    return "Actualmente no hay arrendamiento del contenedor.";
                case LeaseNotPresentWithLeaseOperation:
                    return "Actualmente no hay ninguna concesión en el blob/contenedor.";
                case MaxBlobSizeConditionNotMet:
                    return "No se cumplió la condición de tamaño máximo de blob especificada.";
                case NoPendingCopyOperation:
                    return "Actualmente no hay ninguna operación de copia pendiente.";
                case OperationNotAllowedOnIncrementalCopyBlob:
                    return "La operación especificada no está permitida en un blob de copia incremental.";
                case PendingCopyOperation:
                    return "Actualmente hay una operación de copia pendiente.";
                case PreviousSnapshotCannotBeNewer:
                    return "Todas las operaciones en blobs en páginas requieren al menos la versión 2009-09-19. El valor del parámetro de consulta de instantánea anterior no puede ser más reciente que el valor del parámetro de consulta de instantánea.";
                case PreviousSnapshotNotFound:
                    return "No se encuentra la instantánea anterior.";
                case PreviousSnapshotOperationNotSupported:
                    return "La instantánea anterior no admite rangos de página de obtención diferencial .";
                case QueryParameterSddInvalid:
                    return "Parámetro sdd no válido.";
                case QueryParameterSasMandatory:
                    return "El parámetro sdd es obligatorio en caso de directorio SAS. No puede estar vacío.";
                case SequenceNumberConditionNotMet:
                    return "No se cumplió la condición de número de secuencia especificada.";
                case SequenceNumberIncrementTooLarge:
                    return "El incremento del número de secuencia no se puede realizar porque daría como resultado un desbordamiento del número de secuencia.";
                case SnapshotCountExceeded:
                    return "Se superó el recuento de instantáneas de este blob.";
                case SnapshotOperationRateExceeded:
                    return "Se superó la tasa de operaciones de instantáneas en este blob.";
                case SnapshotsPresent:
                    return "Esta operación no está permitida mientras el blob tenga instantáneas.";
                case SourceConditionNotMet:
                    return "No se cumple la condición de origen especificada con los encabezados condicionales HTTP.";
                case SystemInUse:
                    return "Este blob está en uso por el sistema.";
                case TargetConditionNotMet:
                    return "No se cumple la condición objetivo especificada con los encabezados condicionales HTTP.";
                case UnauthorizedBlobOverwrite:
                    return "Esta solicitud no está autorizada para realizar sobrescrituras de blobs";
                case UnsupportedHeader:
                    return "Uno de los encabezados especificados en la solicitud no es compatible.";
                case BlobBeingRehydrated:
                    return "Esta operación no está permitida porque el blob se está rehidratando.";
                case BlobArchived:
                    return "Esta operación no está permitida porque el blob se está rehidratando.";
                case BlobNotArchived:
                    return "Este blob no se encuentra actualmente en estado archivado.";
                // This is the public result constant used as a label. A caller that passes that
                // result back through the translator gets this shorter sentence.
                case ParametrosIncompletos:
                    return "La solicitud no se puede procesar.";
                // Reached when the input equals Vacio, for example the blob download's starting
                // result if nothing replaced it. It yields the generic retry message rather than
                // an empty string.
                case Vacio:
                    return "Ha ocurrido un error, por favor inténtelo más tarde.";
                // Compares the input with the full FTP login failure text. A match produces the
                // FTP login message, which is how a TFTP catch message becomes readable.
                case CredencialesIncorrectas:
                    return "No se pudo iniciar sesión en el servidor de FTP.";
                case CredencialesAZURE:
                    return "No se pudo iniciar sesión en el servidor de AZURE.";
                // This case sits after the credential cases, but position does not matter: the
                // labels are unique constants, so exactly one case or default is chosen.
                case ContentLengthLargerThanTierLimit:
                    return "El documento enviado supera el tamaño máximo permitido.";
                // Unknown codes, ordinary exception messages and success strings such as Correcto
                // or ArchivoYaExisteFTP return unchanged. That makes it harmless to translate any
                // result string, but a caller can't tell from the output alone whether a
                // translation took place.
                default:
                    return pRespuesta;
            }
        }
    }
}
