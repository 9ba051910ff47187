using System;

namespace Com.Torvinix.Hid
{
    /// <summary>
    /// Several groups share this enum and reuse the same values (SIMG_RAW, STEMPLATE_AUTO,
    /// UN_TEMPLATE_NO_ENC and LN_TEMPLATE_TORVINIX are all 0), so ToString and switch labels cannot
    /// tell the groups apart.
    /// </summary>
    public enum Extra {

        SIMG_RAW  =    0 ,
        SIMG_BMP  =    1 ,
        SIMG_ISO  =    2 ,
        SIMG_WSQ  =    3 ,

        /// <summary>
        /// These two flags sit above bit 13, so they can be OR'd with a length below 0x4000 without
        /// colliding.
        /// </summary>
        BIT_LAST_SEG    = 0x4000 ,
        BIT_FRAGMENT    = 0x8000 ,

        STEMPLATE_AUTO       = 0  ,
        STEMPLATE_TORVINIX = 0x7D1 ,
        STEMPLATE_ISO     = 0x7D2 ,  /**< Not allow 'encryption 0' and 'encryption 2' attribute */
        STEMPLATE_ANSI    = 0x7D3 ,  /**< Not allow 'encryption 0' and 'encryption 2' attribute */

        UN_TEMPLATE_NO_ENC  = 0x0, /**< This template does not encrypted */
        UN_TEMPLATE_ENC0    = 0x1, /**< This template is encrypted by 128-bit AES key at the maximum security */
        UN_TEMPLATE_ENC2    = 0x3, /**< This template is encrypted by 1024-bit RSA key at the maximum security */

        /// <summary>
        /// 0x000F lies outside the concrete formats 0..2, so automatic detection cannot be mistaken
        /// for any of them.
        /// </summary>
        LN_TEMPLATE_AUTO    = 0x000F, /**< DeviceSDK automatically detects enrolled template format */
        LN_TEMPLATE_TORVINIX = 0, /**< Torvinix proprietary format */
        LN_TEMPLATE_ISO     = 1, /**< ISO 19794-2:2005 format */
        LN_TEMPLATE_ANSI    = 2, /**< ANSI 378:2004 format */

        LFD_RESULT_DISABLED         = 0x0,   /**< Cannot inspect(because LFD option is disabled) */
        LFD_RESULT_FAIL             = 0x1,   /**< Fail to inspect */
        LFD_RESULT_FAKE_FINGER      = 0x2,   /**< the latest captured image is fake finger */
        LFD_RESULT_LIVE_FINGER      = 0x3,   /**< the latest captured image is live finger */

        /// <summary>
        /// Each finger is one bit, so fingers combine into a mask, e.g. left index plus right index
        /// is 0x0100 | 0x0008 = 0x0108.
        /// </summary>
        FIDX_LEFT_LITTLE  = 0x0800, /**< Left Little Finger */
        FIDX_LEFT_RING    = 0x0400, /**< Left Ring Finger */
        FIDX_LEFT_MIDDLE  = 0x0200, /**< Left Middle Finger */
        FIDX_LEFT_INDEX   = 0x0100, /**< Left Index Finger */
        FIDX_LEFT_THUMB   = 0x0080, /**< Left Thumb Finger */
        FIDX_RIGHT_LITTLE = 0x0001, /**< Right Little Finger */
        FIDX_RIGHT_RING   = 0x0002, /**< Right Ring Finger */
        FIDX_RIGHT_MIDDLE = 0x0004, /**< Right Middle Finger */
        FIDX_RIGHT_INDEX  = 0x0008, /**< Right Index Finger */
        FIDX_RIGHT_THUMB  = 0x0010, /**< Right Thumb Finger */
        FIDX_UNDEFINE_0   = 0x0040, /**< Undefined */
        FIDX_UNDEFINE_1   = 0x0020, /**< Undefined */

        DEV_SLEEP_MODE  = 0x0001, /**< Sleep mode */
        DEV_WAKEUP_MODE = 0x0002, /**< Wakeup mode */

        /// <summary>
        /// bm-ss device
        /// </summary>
        DEVICE_TYPE_BMSS = 0 ,

        DEVICE_TYPE_BMS2S = 1 ,

    };
}
