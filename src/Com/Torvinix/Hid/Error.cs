using System;
using System.Linq;

namespace Com.Torvinix.Hid
{
    /// <summary>
    /// Negative values are failures. Values above zero are warnings, so check for failure with
    /// "&lt; 0", not "!= 0".
    /// </summary>
    public enum Error
    {
        /// <summary>
        /// CTRL_SUCCESS and ECH_SUCCESS are both 0, so Enum.GetName may return either name for a
        /// successful result.
        /// </summary>
        CTRL_SUCCESS                        =       0 ,   /**< Success */
        CTRL_ERR_FAIL                       =      -1 ,   /**< Unspecified failure */
        CTRL_ERR_UNKNOWN                    =      -2 ,   /**< Unknown Error Occured  */
        CTRL_ERR_INVALID_PARAM              =      -3 ,   /**< A parameter is invalid */
        CTRL_ERR_UNSUPPORT_CMD              =      -4 ,   /**< Unsupported command */
        CTRL_ERR_NOT_AUTHORIZED             =      -5 ,   /**< Not authorized */
        CTRL_ERR_INVALID_MODE               =      -6 ,   /**< Invalid mode */
        CTRL_ERR_MEM_ALLOC                  =      -7 ,   /**< Memory allocation failed */
        /// <summary>
        /// The numbering has gaps (-8, -33 and others). Casting an unlisted device code still
        /// yields an Error value, but Enum.IsDefined returns false for it.
        /// </summary>
        CTRL_ERR_MEM_OUT                    =      -9 ,   /**< Memory is out */
        CTRL_ERR_GET_DATA                   =     -10 ,   /**< Failed to get data from device */
        CTRL_ERR_NEED_REBOOT                =     -11 ,   /**< Need to reboot device before the operation */
        CTRL_ERR_SYSTEM_IS_NOT_LOADED       =     -12 ,   /**< The system module is not correct loaded  */
        CTRL_ERR_FILE_EMPTY                 =     -13 ,   /**< Have no file to send or save */

        CTRL_ERR_PROCESS_CORRUPT            =     -20 ,   /**< The module is corrupted */
        CTRL_ERR_CAPPROC_FAILED             =     -21 ,   /**< The capture process failed  */
        CTRL_ERR_CAPPROC_CANNOT_START       =     -22 ,   /**< Cannot start capture process */
        CTRL_ERR_CAPPROC_CORRUPT            =     -23 ,   /**< DeviceSDK module is corrupt.  */

        CTRL_ERR_INVALID_ID                 =     -30 ,   /**< Invalid user ID */
        CTRL_ERR_INVALID_AUTH               =     -31 ,   /**< Invalid authority */
        CTRL_ERR_INVALID_PWD                =     -32 ,   /**< Invalid password */
        CTRL_ERR_NO_LOGGED_USER             =     -34 ,   /**< No registered user  */
        CTRL_ERR_INVALID_TEMPLATE           =     -35 ,   /**< Invalid template */
        CTRL_ERR_ALREADY_USER_EXIST         =     -36 ,   /**< The user ID already exist */
        CTRL_ERR_NO_ENROLLED_USER           =     -37 ,   /**< No enrolled user */

        CTRL_ERR_CAPTURE_TIMEOUT            =     -40 ,   /**< Timeout  */
        CTRL_ERR_IS_CAPTURING               =     -41 ,   /**< The capture is busy  */
        CTRL_ERR_BUFFER_IS_NOT_READY        =     -42 ,   /**< The buffer is not ready  */
        CTRL_ERR_FAKE_FINGER                =     -43 ,   /**< The finger is fake finger  */
        CTRL_ERR_NO_FINGER_FOUND            =     -44 ,   /**< No finger on sensor */
        CTRL_ERR_CAPTURE_IS_NOT_RUNNING     =     -45 ,   /**< Capture is not running  */
        CTRL_ERR_LFD_FAILED                 =     -46 ,   /**< LFD is failed */
        CTRL_ERR_CAPTURE_ABORTED            =     -47 ,   /**< Capture function has been aborted */
        CTRL_ERR_CHECK_STATUS               =     -48 ,   /**< Status check is not enabled */

        CTRL_ERR_EXTRACTION_FAILED          =     -60 ,   /**< Failed to extract template data */
        CTRL_ERR_ENCRYPT_DATA               =     -61 ,   /**< Failed to encrypt the data  */
        CTRL_ERR_DECRYPT_DATA               =     -62 ,   /**< Failed to decrypt the data  */
        CTRL_ERR_MATCHING_FAILED            =     -63 ,   /**< Failed to match the template  */
        CTRL_ERR_VERIFY_NOT_MATCHED         =     -64 ,   /**< ID and finger are not matched */
        CTRL_ERR_GET_QUALITY                =     -65 ,   /**< Failed to get quality from template  */
        CTRL_ERR_BASE64_ENCODING_FAILED     =     -66 ,   /**< Failed to base64 encode */
        CTRL_ERR_NO_ENROLLED_DATA           =     -67 ,   /**< There is no enrolled data */
        CTRL_ERR_ENCRYPT_OPTION_IS_NOT_SET  =     -68 ,   /**< Template encrypt is not enable */
        CTRL_ERR_TEMPLATE_TYPE_NOT_IDENTICAL=     -69 ,   /**< Enrolled template type is not identical with the template transfered for verification or identification */
        CTRL_ERR_IMAGE_ENCODING_FAILED      =     -70 ,   /**< Failed to image encode  */
        CTRL_ERR_IMAGE_FORMATING_FAILED     =     -71 ,   /**< Failed to image format  */
        CTRL_ERR_DB_ACCESS_FAIL             =     -72 ,   /**< Failed to access db  */
        CTRL_ERR_IDENTIFY_NOT_MATCHED       =     -73 ,   /**< ID and finger are not matched */
        CTRL_ERR_DB_INTERNAL_ERROR          =     -74 ,   /**< DB is corrupted  */
        CTRL_ERR_IDENTIFY_IS_NOT_RUNNING    =     -75 ,   /**< Identity function is not  running */

        CTRL_ERR_WEB_READ_DATA              =     -85 ,   /** Failed to read data  */      
        CTRL_ERR_WEB_WRITE_DATA             =     -86 ,   /** Failed to write data  */     

        CTRL_ERR_DEVICE_MALFUNCTIONING      =     -90 ,   /**< Device malfunctioning  */
        CTRL_ERR_CANNOT_FIND_PERIPHERAL     =     -91 ,   /**< Cannot find peripheral device. Such as EEPROM, Touch */
        CTRL_ERR_SYS_CONFIG_CORRUPT         =     -92 ,   /**< System configuration value is corrupted  */
        CTRL_ERR_PERIPHERAL_CTRL_FAILED     =     -93 ,   /**< Failed to initialize Peripheral  */
        CTRL_ERR_SET_CONFIG_VALUE           =     -101 ,  /**< Failed to set config value  */
        CTRL_ERR_GET_CONFIG_VALUE           =     -102 ,  /**< Failed to get config value  */

        /// <summary>
        /// Codes from -110 to -119 form a block apart from the CTRL codes (-1 to -102), so the
        /// range shows which layer reported the failure.
        /// </summary>
        ECH_SUCCESS                         =       0 ,   /**< SUCCESS */
        ECH_ERR_GENERAL                     =    -110 ,   /**< FAIL - reason is not specified */
        ECH_ERR_NACK                        =    -111 ,   /**< The device sent a NACK for previous request */
        ECH_ERR_NOT_RESPOND                 =    -112 ,   /**< The device didn't not respond */
        ECH_ERR_TIMEOUT                     =    -113 ,   /**< Timeout happened */
        ECH_ERR_NOT_INITIALIZED             =    -114 ,   /**< The library is not initialized */
        ECH_ERR_ABNORMAL_STATE              =    -115 ,   /**< Abnomal state happenend */
        ECH_ERR_INVALID_COMMAND             =    -116 ,   /**< Tried to use a unsupported command */
        ECH_ERR_INVALID_PARAMETER           =    -117 ,   /**< Parameter is incorrect */
        ECH_ERR_USB_IO                      =    -118 ,   /**< Failed to access USB device */
        ECH_ERR_INVALID_PROTOCOL            =    -119 ,   /**< Protocol communications failed */
        /// <summary>
        /// Positive codes such as these are not failures and must not be treated as errors by
        /// callers that test the sign.
        /// </summary>
        ECH_WRN_GENERAL                     =     110,    /* Error code greater than zero is not real error */
        ECH_WRN_PENDING                     =     111 ,
    };

}
