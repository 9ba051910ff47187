/*
 * Gives numeric codes to device commands in three prefixed families, CMT_, DAT_ and VAT_, held as
 * plain ints.
 */
namespace Com.Torvinix.Hid {
    public enum Cmd : int {
        /// <summary>
        /// CMD_NA, CMT_NA, DAT_NA and VAT_NA are all 0, so turning 0 back into a name cannot tell
        /// which one was meant.
        /// </summary>
        CMD_NA = 0,
        CMT_NA = 0,
        CMT_CAPTURE = 1,
        CMT_DEVICE_CTRL = 2,
        CMT_EXTRACT = 3,
        CMT_SEND_DATA = 5,
        CMT_RECEIVE_DATA = 6,
        CMT_USER_CTRL = 16,
        CMT_SET = 17,
        CMT_GET = 18,
        CMT_VERIFY = 32,
        CMT_ENROLL = 33,
        CMT_IDENTIFY = 34,
        DAT_NA = 0,
        /// <summary>
        /// DAT_ values overlap CMT_ ones: 16 is also CMT_USER_CTRL and 32 is also CMT_VERIFY.
        /// </summary>
        DAT_DATA_IN = 16,
        DAT_DATA_OUT = 32,
        VAT_NA = 0,
        VAT_ENCRYPT_OPT = 2,
        VAT_IS_FINGER_ON = 4,
        VAT_IS_TOUCH_ON = 5,
        VAT_DEV_INFO = 6,
        VAT_CAPTURE_OPT = 7,
        VAT_TEMPLATE_OPT = 8,
        VAT_VERIFIY_OPT = 9,
        VAT_IMAGE_OPT = 10,
        VAT_PARAM_RESET = 12,
        VAT_IDENTIRY_OPT = 13,
        VAT_IS_STREAM_UPDATE = 14,
        VAT_RESET_DATA = 15,
        VAT_USB_TYPE = 17,
        VAT_HID_PROTOCOL_VER = 19,
        VAT_LAST_STATUS = 21,
        VAT_DB_INFO = 22,
        VAT_DB_IMPORT_TYPE = 23,
        VAT_DB_ENCRYPT_KEY = 24,
    }
}
