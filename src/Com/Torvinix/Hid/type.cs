using System.Linq;

namespace Com.Torvinix.Hid
{
    /// <summary>
    /// PAC_ECHO uses the high bit 0x80, clear of the small kind values 0..6.
    /// </summary>
    public enum PacketType {
        PAC_NA     =   0 ,
        PAC_CMD    =   1 ,
        PAC_SET    =   2 ,
        PAC_GET    =   3 ,
        PAC_DATA   =   4 ,
        PAC_DATA_IN   =   5 ,
        PAC_DATA_OUT =    6 ,
        PAC_ECHO   =   0x80 ,
    }

    /// <summary>
    /// This enum merges many sub-code groups whose values overlap (SUB_NA, CCT_NA, CDT_NA and
    /// others are all 0). Which meaning applies depends on the command sent, and a switch over Sub
    /// cannot list two names with the same value.
    /// </summary>
    public enum Sub {
        SUB_NA   =   0 ,
        CCT_NA   =   0 ,   /**< not defined  */
        CCT_SINGLE    =  1 ,   /**< capture single  */
        CCT_LOOP   =   2 ,   /**< capture loop  */
        CCT_PREVIEW   =   3 ,   /**< preview mode  */
        CCT_STOP   =  0x10 ,   /**< abort capture command */

        /// <summary>
        /// The high byte carries the image format, matching SIMG values 0..3 shifted left by 8, and
        /// 0x0002 is always kept in the low byte; e.g. BMP is 1 &lt;&lt; 8 | 2 = 0x0102.
        /// </summary>
        CSI_RAW_IMAGE  =    0x0000 | 0x0002 ,   /**< RAW image */
        CSI_BMP_IMAGE  =    0x0100 | 0x0002 ,   /**< BMP format image */
        CSI_ISO_IMAGE  =    0x0200 | 0x0002 ,   /**< ISO format image with the current configuration */
        CSI_WSQ_IMAGE  =    0x0300 | 0x0002 ,   /**< WSQ format image */

        /// <summary>
        /// Low byte 0x01, format in bits 8..11 (0 Torvinix, 1 ISO, 2 ANSI, as in LN_TEMPLATE), and
        /// 0x1000 marks AES encryption; e.g. encrypted ISO is 0x1000 | 0x0100 | 0x01 = 0x1101.
        /// </summary>
        CST_TORVINIX_TEMPLATE =      0x0001 ,  /**< Torvinix template - this template is not encrypted */
        CST_ENC_TORVINIX_TEMPLATE =  0x1001 ,  /**< Torvinix template - this template is encrypted by 128-bit AES key */
        CST_ISO_TEMPLATE =          0x0101 ,  /**< ISO 19794-2:2005 format template - this template is not encrypted */
        CST_ENC_ISO_TEMPLATE =      0x1101 ,  /**< ISO 19794-2:2005 format template - this template is encrypted by 128-bit AES key */
        CST_ANSI_TEMPLATE =         0x0201 ,  /**< ANSI 378:2004 format template - this template is not encrypted */
        CST_ENC_ANSI_TEMPLATE =     0x1201 ,  /**< ANSI 378:2004 format template - this template is encrypted by 128-bit AES key */

        CDT_NA      =   0 ,   /**< not defined */
        CDT_RESET_DEVICE    =   (0x02) ,   /**< reset the device */
        /// <summary>
        /// These evaluate to 0x15 and 0x16, while the DB pair below gives 0x1C and 0x1D.
        /// </summary>
        CDT_START_FW_SEND   =   (0x01 | 0x14) ,  /**< begin to upgrade firmware */
        CDT_FINISH_FW_SEND  =   (0x02 | 0x14) ,  /**< finish to upgrade firmware */
        CDT_START_DB_SEND   =   (0x00 | 0x1C) ,  /**< begin to upgrade resource */
        CDT_FINISH_DB_SEND  =   (0x01 | 0x1C) ,  /**< finish to upgrade resource */

        CTI_DB_IMAGE    =   0x03 ,   /**< db upgrade */
        CTI_FW_IMAGE    =   0x04 ,   /**< OS upgrade */

        DBI_CAPTURED_TEMPLATE = 0x01 ,   /**< get captured teamplte */
        DBI_TRANSFERED_TEMPLATE = 0x02 ,   /**< get transfered teamplte */
        /// <summary>
        /// The low nibble picks captured, transferred or preview data, and 0x10 selects an image
        /// instead of a template.
        /// </summary>
        DBI_CAPTURED_IMAGE    = 0x01|0x10 ,   /**< get captured image */
        DBI_TRANSFERED_IMAGE  = 0x02|0x10 ,   /**< get transfered image */
        DBI_PREVIEW_IMAGE    =  0x03|0x10 ,   /**< preview image */

        DBI_NO_ENCRYPT = 0x00 ,
        /// <summary>
        /// DBI_ENCRYPT_DATA shares its value with the image bit above, so it only has its own
        /// meaning in its own command.
        /// </summary>
        DBI_ENCRYPT_DATA =     0x10 ,   /** encrypted templates of user enrolled) */
        DBI_DECRYPT_DATA =     0x01 ,   /** decrypted templates of user enrolled) */

        UDI_USER_LIST     = 0x01|0x20 ,   /** candidate user list */
        UDI_TEMPLATE =  0x02 | 0x20 ,   /** get enrolled templates */

        DII_DB_IMANGE  = 0x01 | 0x30 ,   /** get DB image */

        CVT_TIMEOUT  =   0x01 ,   /** Capture timeout */
        CVT_SENSITIVITY =     0x02 ,   /** Sensitivity */
        CVT_LFD_LEVEL =      0x03 ,   /** LFD sensitivity */
        CVT_EXT_LIGHT =       0x04 ,   /** External Light Removal */

        TVT_TEMPLATE_FORMAT =  0x01 ,   /** Template format setting */
        TVT_TEMPLATE_SIZE   =   0x02 ,   /** Template size setting */

        VVT_SECURITY_LEVEL =  0x01 ,   /** FP Security Level */

        /// <summary>
        /// IVT_AUTO_ROTATE and IVT_COMPRESS_RATIO are both 0x02, so the command decides which
        /// setting is meant.
        /// </summary>
        IVT_AUTO_ROTATE   =  0x02 ,   /** image auto rotate */
        IVT_FAST_MODE  =    0x03 ,   /** enable preview mode */
        IVT_TIMEOUT    =    0x04 ,   /** preivew timeout */

        IVT_IMAGE_FORMAT  =   0x01 ,   /** output image foramt */
        IVT_COMPRESS_RATIO =  0x02 ,   /** output image compression */

        LVT_LFD_RESULT  =     0x02 ,   /** Get lfd result */

        UVT_USB_FULLSPEED  = 0x01 ,   /** USB Full Speed mode */
        UVT_USB_HIGHSPEED  = 0x02 ,   /** USB High Speed mode */
        UVT_USB_FIDO        =   0x03 ,   /** USB Device type as HID with FIDO */

        DVT_DB_IMPORT_NEW   =   0x01 ,   /** db import mode - New */
        DVT_DB_IMPORT_OVERWRITE  =  0x02 ,   /** db import mode - Overwrite */
        DVT_DB_IMPORT_MERGE =     0x03 ,   /** db import mode - Merge */

        RVT_CAPTURE_IMG   =   0x01 ,    /** resend received captured image */
        RVT_TRANSFER_IMG   =  0x02 ,   /** resend received transfered image */
        RVT_EXTRACT_TEMPLATE  = 0x03 ,   /** resend received extraced template */
        RVT_TRANSFER_TEMPLATE = 0x04 ,   /** resend received transfered template */

        /// <summary>
        /// The low nibble is the format (0 Torvinix, 1 ISO, 2 ANSI, F undefined). The high nibble
        /// is the encryption, 0x10 for AES and 0x30 for RSA, matching UN_TEMPLATE_ENC0/ENC2 (1 and
        /// 3) shifted left by 4.
        /// </summary>
        CND_F1_DEFAULT =   0x00 ,
        CND_F1_TORVINIX_TEMPLATE     =   0x00 ,    /** Torvinix template  (Not encrypted) */
        CND_F1_ENC0_TORVINIX_TEMPLATE =  0x10 ,   /** Torvinix template  (Encrypted by 128 bit AES key) */
	    CND_F1_ENC2_TORVINIX_TEMPLATE = 0x30 ,   /** Torvinix template  (Encrypted by 1024 bit RSA key) */
	
	    CND_F1_ISO_TEMPLATE			=	0x01 ,    /** ISO 19794-2:2005 format template (Not encrypted) */
	    CND_F1_ENC0_ISO_TEMPLATE		=  0x11 ,   /** ISO 19794-2:2005 format template (Encrypted by 128 bit AES key) */
	    CND_F1_ENC2_ISO_TEMPLATE		= 0x31 ,   /** ISO 19794-2:2005 format template (Encrypted by 1024 bit RSA key) */
	
	    CND_F1_ANSI_TEMPLATE			= 0x02 ,    /** ANSI 378:2004 format template (Not encrypted) */
	    CND_F1_ENC0_ANSI_TEMPLATE		= 0x12 ,   /** ANSI 378:2004 format template (Encrypted by 128 bit AES key) */
	    CND_F1_ENC2_ANSI_TEMPLATE		= 0x32 ,   /** ANSI 378:2004 format template (Encrypted by 1024 bit RSA key) */

        CND_F1_UNDEFINE_TEMPLATE =		0x0F  , /** F1 Undefined (Not encrypted) */
	    CND_F1_UNDEFINE_ENC0_TEMPLATE =	0x1F ,  /** F1 Undefined (Encrypted by 128 bit AES key) */
        CND_F1_UNDEFINE_ENC2_TEMPLATE =	0x3F ,  /** F1 Undefined (Encrypted by 1024 bit RSA key) */
	
        CNM_F2_LIVE_TEMPLATE	=	 0x00 , /** transferred template or extracted from capture template */
        CNM_F2_TRANSFERED_TEMPLATE	=	0x01 , /** transferred template */
        CNM_F2_LAST_CAPTURE_DATA	=	0x02 , /** template extracted from last captured data */
        CNM_F2_LAST_TEMPLATE		=	0x05 , /** last extraced or transfered template */

        /// <summary>
        /// Each value is an F1 code shifted left by 8 and OR'd with a CNM_F2 source in the low
        /// byte, e.g. 0x1F &lt;&lt; 8 | 0x01 = 0x001F01.
        /// </summary>
        CNO_E_LIVE_UNDEFINE_TEMPLATE =		0x000F00 ,  /** transferred template or extracted from capture template */
	    CNO_E_LIVE_UNDEFINE_ENC0_TEMPLATE =	0x001F00 ,  /** transferred template or extracted from capture template */
        CNO_E_LIVE_UNDEFINE_ENC2_TEMPLATE =	0x003F00 ,  /** transferred template or extracted from capture template */

        CNO_E_TRANSFER_UNDEFINE_TEMPLATE =		0x000F01 ,  /** transferred template */
	    CNO_E_TRANSFER_UNDEFINE_ENC0_TEMPLATE =  0x001F01 ,  /** transferred template */
	    CNO_E_TRANSFER_UNDEFINE_ENC2_TEMPLATE =  0x003F01 ,  /** transferred template */

	    CNO_E_LAST_IMG_UNDEFINE_TEMPLATE =		0x000F02 ,  /** template extracted from last captured template */
        CNO_E_LAST_IMG_UNDEFINE_ENC0_TEMPLATE = 0x001F02 ,  /** template extracted from last captured template */
	    CNO_E_LAST_IMG_UNDEFINE_ENC2_TEMPLATE = 0x003F02 ,  /** template extracted from last captured template */

	    CNO_E_LAST_TEMPLATE_UNDEFINE_TEMPLATE =		0x000F05 ,  /** last extraced template or transfered template */
	    CNO_E_LAST_TEMPLATE_UNDEFINE_ENC0_TEMPLATE =	0x001F05 ,  /** last extraced template or transfered template */
	    CNO_E_LAST_TEMPLATE_UNDEFINE_ENC2_TEMPLATE =	0x003F05 ,  /** last extraced template or transfered template */
	
        CVM_TRANSFERED_TEMPLATE = 0x00 ,   /** transferred template vs enrolled template */
        CVM_ENROLLED_TEMPLATE   = 0x01,   /** extracted template vs enrolled template */
        CVM_ENROLLED_VS_TRANSFERED = 0x02,   /** enrolled template vs transferred template */

        CIM_LIVE_TEMPLATE    =  0x0000 ,   /** (capture template or transfered template) vs  enrolled template, Default mode */
        CIM_TRANSFERED_TEMPLATE = 0x0001 ,  /** transfered template vs  enrolled template */
        CIM_LAST_TEMPLATE	 =  0x0002,      /** last captured or transferred template vs  enrolled template */
        CIM_ABORT_IDENTIRY	=    0x0003,      /** abort identify */
	
        /// <summary>
        /// The low nibble is the operation (4 add, 5 delete), and bits 0x0100 to 0x0800 choose the
        /// target, so the same operation appears with several scopes.
        /// </summary>
        CUC_LOGOUT			=	0x0000,       /** logout */
        CUC_LOGIN			=	0x0001,       /** login */
        CUC_CHANGE_PWD		=	0x0002,       /** change password */
        CUC_CHECK_USER		=	0x0003,       /** check exist user */
        CUC_ADD_NORMAL_USER =  0x0004 ,   /** add enroll user */
	    /// <summary>
	    /// This equals CUC_DELETE_ALL_NORMAL_USER's 0x0100 bit plus a different operation nibble,
	    /// so both parts must be compared.
	    /// </summary>
	    CUC_ADD_POWERL_USER	=   0x0004 | 0x0100   ,   /** add admin user */
	    CUC_DELETE_SPECIFIC_USER =  0x0005 | 0x0800 ,   /** delete enroll / admin user */
        CUC_DELETE_ADMIN	=	   0x0005 | 0x0400  , /** delete admin user */
	    CUC_DELETE_ALL_POWER_USER = 0x0005 | 0x0200  , /** delete all admin user */
        CUC_DELETE_ALL_NORMAL_USER =   0x0005 | 0x0100  , /** delete all enrolled */     

        CDI_DEV_INFO		   =      0x00 , /** device information with protocol version */
	    CDI_MODEL_NAME		   =  0x01 ,     /** only model name  */
	    CDI_MODULE_SN		   =  0x02 ,     /** only module serial number */
	    CDI_PRODUCT_SN		  =   0x03 ,     /** Only product serial number */

        /// <summary>
        /// The low bits give the algorithm (1 AES, 2 RSA), and 0x0100, 0x0200 or 0x0800 give the
        /// key scope; e.g. session-key RSA is 0x0002 | 0x0200 = 0x0202.
        /// </summary>
        CEM_UNIQ_N_AES		=	0x0001  | 0x0100 , // unique key, AES with 128 bit key
	    CEM_UNIQ_N_RSA		=	0x0002  | 0x0100 , // unique key, RSA with 1024 bit key
	    CEM_EACH_N_AES		=	0x0001  | 0x0200 , // individual session key, AES with 128 bit key
	    CEM_EACH_N_RSA		=	0x0002  | 0x0200 , // individual session key, RSA with 1024 bit key
	    CEM_SYNC_N_AES		=	0x0001  | 0x0800 , // same session key with other HID, AES with 128 bit key
	    CEM_SYNC_N_RSA		=	0x0002  | 0x0800 , // same session key with other HID, RSA with 1024 bit key

        CEM_NA          =       0x0000 ,

        CBI_SUMMARY = 0x01,
    };
}
