/*
 * Declares the managed side of the native library CG4EssentialsApi.dll. It has static P/Invoke
 * entry points, the enums and sequential structs that those entry points exchange, and stdcall
 * delegate types for the library's callbacks. Two families share these types: the CG4_Main_,
 * CG4_Capture_ and CG4_Controls_ functions take no device handle, while most CG4_M_ functions take
 * an int handle that CG4_M_Main_Initialize writes back through its ref parameter. Every CG4 import
 * returns a ReturnCodes value. Structs cross by ref or pointer when the library fills them, by
 * value when it reads them, and callers register delegates that they must keep reachable.
 */
using System;
using System.Runtime.InteropServices;
using System.Runtime.Remoting.Messaging;
using System.Security.Cryptography;

namespace CG4Essentials
{
    /// <summary>
    /// Holds only static members and nested types, so it serves as a container for the bindings; an
    /// instance adds nothing to what the static members already provide.
    /// </summary>
    public class APIWrapper
    {
        /// <summary>
        /// Element count for every fixed char array in CG4PropertyInfo and CG4ApiVersion. Those
        /// structs use StructLayout's default Ansi character set, so each char crosses as one byte
        /// and each array is a 128-byte block. The text arrives NUL-padded, so the readable part
        /// ends at the first '\0', e.g. new string(a, 0, Array.IndexOf(a, '\0')) when a NUL is
        /// present.
        /// </summary>
        private const int CG4_MAX_STR_LEN = 128;
        /// <summary>
        /// Sets the length of CG4MScannerExist.scannerType; each unit adds four bytes to that
        /// struct's native size, since the elements cross as I4.
        /// </summary>
        private const int CG4_MAX_DEVICE_NUM = 10;

        /// <summary>
        /// Result type of every CG4 import; the native int return is reinterpreted as this enum, so
        /// a number not listed here still arrives intact and only Enum.IsDefined tells it apart.
        /// Two pairs of members share a number, so a switch cannot carry case labels for both names
        /// of a pair, and ToString on such a value may print either name.
        /// </summary>
        public enum ReturnCodes
        {
            /// <summary>
            /// CG4_GENERIC_ERR is also 0, so a test against CG4_GENERIC_ERR is true when the call
            /// succeeded, not when it failed.
            /// </summary>
            CG4_STATUS_OK = 0,
            CG4_GENERIC_ERR = 0,

            //***** Common Errors -1 ~ -99 *****/
            CG4_ERR_INVALID_PARAM_VALUE = -1,      // Invalid parameter
            CG4_ERR_MEM_ALLOC = -2,      // Memory allocation failure
            CG4_ERR_NOT_SUPPORTED = -3,      //	Command not supported
            CG4_ERR_FILE_OPEN = -4,      // 파일 열기 에러
            CG4_ERR_FILE_READ = -5,      // 파일 읽기 에러
            CG4_ERR_THREAD_RESUME_ERR = -6,      // 캡쳐 쓰레드 Resume 오류
            CG4_ERR_THREAD_CREATE_ERR = -7,      // 캡쳐 쓰레드 생성오류
            CG4_ERR_EVENT_CREATE_ERR = -8,      // Event(CreateEvent) 생성오류
            CG4_ERR_LOG_LEVEL_LOW = -9,      // 로그레벨이 초기값 설정보자 낮게 설정하려 했을때
            CG4_ERR_LOG_DIRECTORY_IS_NO_EXIST = -10,     // 로그디렉토리 Path가 등록되지 않았을때
            CG4_ERR_DIRECTORY_CREATE = -11,     // 디렉토리 생성에 실패
            CG4_ERR_FILE_WRITE = -12,     // 파일 쓰기 에러

            //***** Device Errors *****/ 
            CG4_DEVICE_ERR = -600,    // Generic device error
            /// <summary>
            /// Shares -600 with CG4_DEVICE_ERR, so the two names are the same value in every
            /// comparison.
            /// </summary>
            CG4_ERR_DEVICE_IO = -600,	// 디바이스 I/O 에러
            CG4_ERR_COMMAND_FAILED = -601,	// 디바이스의 명령어 수행에 문제가 발생함
            CG4_ERR_COMMAND_TIMEOUT = -602,	// 디바이스의 응답에 문제가 있음. (명령어는 일단 실행 된것으로 보임)
            CG4_ERR_NO_DEVICE = -603,	// 연결된 기기가 없을 때
            CG4_ERR_NO_MATCHING_DEVICE = -604,	// 요구된 기기의 조건과 맞는 기기를 찾을 수 없음. (예:지문스캐너에서 손바닥캡쳐장비에 대한 요구)
            CG4_ERR_DEVICE_ACTIVE = -605,	// 기기가 현재 사용 중임
            CG4_ERR_NOT_INITIALIZED = -606,	// 명령어를 사용할 디바이스가 초기화 되지 않았음
            CG4_ERR_IS_INITIALIZED = -607,	// 명령어를 처리할 수 없음 (To process the command)
            CG4_ERR_DEVICE_BUSY = -608,	// 기기가 바쁨
            CG4_ERR_NO_HARDWARE_SUPPORT = -609,	// 하드웨어에서 제공되지 않는 기능 요청
            CG4_ERR_DEVICE_READ_PARAM = -610,	// 요청된 파라미터 읽기 실패
            CG4_ERR_DEVICE_WRITE_PARAM = -611,	// 요청된 파라미터 쓰기 실패
            CG4_ERR_DEVICE_INVALID_PARAM = -612,	// 디바이스로부터 잘못된 파라미터가 수신됨
            CG4_ERR_DEVICE_INSUFFICIENT_MEMORY = -613,	// 메모리가 부족함
            CG4_ERR_DEVICE_WRONG_OPERATION_MODE = -614,	// 디바이스의 현재 모드에서 처리되지 않는 명령어
            CG4_ERR_IS_CAPTUREING = -615,	// 짓입중 오류
            CG4_ERR_DEVICE_NO_SUPPORT = -616,	// 지원 되지 않는 장비
            CG4_ERR_DEVICE_EXCEED_MAX = -617,	// 지원 되어지는 최대 채널 초과
            CG4_ERR_HANDLE_INVALID = -618,	// 입력된 Handle 값을 정상적으로 찾지 못함.
            CG4_ERR_HANDLE_NOT_MATCH = -619,	// 목표 Handle 과 지정 Handle이 일치하지 않음.
            CG4_ERR_AUTO_CAP_AREA_INFO = -620,	// Auto Capture Area 설정시 에러
            CG4_ERR_NOT_CAPTURING = -621,	//  Roll, Flat 캡쳐 타입이 아닌데 Roll 기능수행.
            CG4_ERR_CAPTURE_PALMMOVING = -622,	// Capture Type이 Palm일경우, 이미지가 Moving 중.
            CG4_ERR_CONTROL_STREAM = -623,    // [CS500e Only] Firmware Control 실패.
            CG4_ERR_STILL_INFORMATION_SET = -624,    // [CS500e Only] 자동지문캡쳐정보 Setting 실패.
            CG4_ERR_STUFF_AND_RUN_STREAM = -625,    // [CS500e Only] 스트림으로 보낸 명령어 Ack가 비정상.
            CG4_ERR_SET_VIDEO_PROP = -626,    // 영상 해상도 변경 실패
            CG4_ERR_SET_EXPOSURE_FAILED = -627,    // AE 적용중 에러
            CG4_ERR_SETUP_DI_ENUM_DEVICE_INFO = -628,    // USB 장치 연결끊김 디바이스 정보 읽기 에러
            CG4_ERR_USB_VERSION_NO_SUPPORT = -629,    // 연결된 USB 버젼이 낮습니다 3.0으로 변경요청

            //*****Mosaic Error Codes*****/
            CG4_MOSAIC_ERR = -800, // Default for all mosaic Errors
            /// <summary>
            /// From here on the members have no explicit values, so each is one more than the one
            /// before, counting up from -800. This one is -799, InvalidInputParameters9 is -790,
            /// InvalidInputPointer is -789, and the last member, TooManyDefectedLines, is -759.
            /// Inserting, removing or reordering a member shifts every later value.
            /// </summary>
            CG4_ERR_MOSAIC_InvalidInputParameters,                    // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters1,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters2,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters3,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters4,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters5,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters6,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters7,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters8,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputParameters9,                   // 잘못된 입력 파라메터
            CG4_ERR_MOSAIC_InvalidInputPointer,                       // NULL 포인터 입력
            CG4_ERR_MOSAIC_CannotAllocateMemory,                      // 메모리 할당 실패
            CG4_ERR_MOSAIC_Cannot,
            CG4_ERR_MOSAIC_CannotOpenImageFile,                     // 이미지 파일 열기 실패
            CG4_ERR_MOSAIC_CannotReadImageData,                     // 이미지 파일 읽기 실패
            CG4_ERR_MOSAIC_CannotOpenCaptureDevice,                 // 캡쳐 디바이스 연결 실패
            CG4_ERR_MOSAIC_DirtySensorWindow,                         
            CG4_ERR_MOSAIC_LowContrast,                              
            CG4_ERR_MOSAIC_LowExplosure,                             
            CG4_ERR_MOSAIC_LowBrightness,                            
            CG4_ERR_MOSAIC_TooWhite,                                 
            CG4_ERR_MOSAIC_TooDark,                                  
            CG4_ERR_MOSAIC_SmallDynamicRange,                        
            CG4_ERR_MOSAIC_SmallVar,                                 
                                                                
            /// <summary>
            /// Blank lines do not reset the implicit numbering: after SmallVar at -776, TooFast is
            /// -775 and Sliding is -772.
            /// </summary>
            CG4_ERR_MOSAIC_TooFast,                                  
            CG4_ERR_MOSAIC_TooSlow,                                  
            CG4_ERR_MOSAIC_RollBack,                                 
            CG4_ERR_MOSAIC_Sliding,                                 

            CG4_ERR_MOSAIC_MosaickedImageForeGoundTooSmall,           
            CG4_ERR_MOSAIC_MosaickedForeGoundWidthTooSmall,          
            CG4_ERR_MOSAIC_MosaickedForeGoundHeightTooSmall,         
            CG4_ERR_MOSAIC_MosaickedForeGoundWidthTooSmallEarlyAbort,
            CG4_ERR_MOSAIC_MosaickedImageCenterTooLow,               
            CG4_ERR_MOSAIC_MosaickedImageCenterTooHigh,          
            CG4_ERR_MOSAIC_MosaickedImageQualityTooLow,             

                                                                    
            /// <summary>
            /// Continues the count at -764, right after MosaickedImageQualityTooLow at -765.
            /// </summary>
            CG4_ERR_MOSAIC_DryFinger,                                
            CG4_ERR_MOSAIC_WetFinger,                                
            CG4_ERR_MOSAIC_DirtySensorWindow1,                       
            CG4_ERR_MOSAIC_FingerIsLeaving,                                               
            CG4_ERR_MOSAIC_Saturated,                                
            CG4_ERR_MOSAIC_TooManyDefectedLines
        }

        /// <summary>
        /// Passed to both SetMode calls and both SetStateLEDs calls, and handed back in the
        /// result-image callback. Every value is explicit, 0 through 33, so reordering members in
        /// source leaves the numbers that cross the boundary unchanged; a new member needs its own
        /// number.
        /// </summary>
        public enum CG4ImageType
        {
            CG4_ROLL_SINGLE_FINGER = 0,
            CG4_FLAT_SINGLE_FINGER = 1,
            CG4_FLAT_RIGHT_FINGERS = 2,
            CG4_FLAT_LEFT_FINGERS = 3,
            CG4_FLAT_TWO_THUMBS = 4,
            CG4_ROLL_RIGHT_THUMB = 5,
            CG4_ROLL_LEFT_THUMB = 6,
            CG4_PALM_RIGHT_FULL = 7,
            CG4_PALM_RIGHT_WRITERS = 8,
            CG4_PALM_RIGHT_LOWER = 9,
            CG4_PALM_RIGHT_UPPER = 10,
            CG4_PALM_LEFT_FULL = 11,
            CG4_PALM_LEFT_WRITERS = 12,
            CG4_PALM_LEFT_LOWER = 13,
            CG4_PALM_LEFT_UPPER = 14,
            CG4_ROLL_RIGHT_INDEX = 15,
            CG4_ROLL_RIGHT_MIDDLE = 16,
            CG4_ROLL_RIGHT_RING = 17,
            CG4_ROLL_RIGHT_SMALL = 18,
            CG4_ROLL_LEFT_INDEX = 19,
            CG4_ROLL_LEFT_MIDDLE = 20,
            CG4_ROLL_LEFT_RING = 21,
            CG4_ROLL_LEFT_SMALL = 22,
            CG4_FLAT_RIGHT_THUMB = 23,
            CG4_FLAT_RIGHT_INDEX = 24,
            CG4_FLAT_RIGHT_MIDDLE = 25,
            CG4_FLAT_RIGHT_RING = 26,
            CG4_FLAT_RIGHT_SMALL = 27,
            CG4_FLAT_LEFT_THUMB = 28,
            CG4_FLAT_LEFT_INDEX = 29,
            CG4_FLAT_LEFT_MIDDLE = 30,
            CG4_FLAT_LEFT_RING = 31,
            CG4_FLAT_LEFT_SMALL = 32,

            CG4_TYPE_NONE = 33,
        };

        /// <summary>
        /// Each member's number is the DPI itself, so (int)CG4_IMAGE_RESOLUTION_1000 is 1000, and
        /// CG4PropertyInfo.nResolution can be cast straight to this enum when it holds 500 or 1000.
        /// </summary>
        public enum CG4ImageResolution
        {
            CG4_IMAGE_RESOLUTION_500 = 500,
            CG4_IMAGE_RESOLUTION_1000 = 1000
        };

        /// <summary>
        /// Error State definition for scanner
        /// </summary>
        public enum CG4ObjectQualityState
        {
            /// <summary>
            /// Only this member is fixed; the rest count up from it, so GOOD is 1 and
            /// TRACKING_NOT_OK is 9. These values reach managed code through the QualityArray
            /// parameter of the object-quality callback.
            /// </summary>
            CG4_OBJECT_NOT_PRESENT = 0,
            CG4_OBJECT_GOOD,
            CG4_OBJECT_TOO_LIGHT,
            CG4_OBJECT_TOO_DARK,
            CG4_OBJECT_BAD_SHAPE,
            CG4_OBJECT_POSITION_NOT_OK,
            CG4_OBJECT_POSITION_TOO_LEFT,
            CG4_OBJECT_POSITION_TOO_RIGHT,
            CG4_OBJECT_CORE_NOT_PRESENT,
            CG4_OBJECT_TRACKING_NOT_OK,
        }

        /// <summary>
        /// Values 0, 1 and 2, delivered as the fingerCountState argument of the object-quality
        /// callback.
        /// </summary>
        public enum CG4ObjectCountState
        {
            CG4_OBJECT_COUNT_OK = 0,
            CG4_TOO_MANY_OBJECTS,
            CG4_TOO_FEW_OBJECTS
        }
        /// <summary>
        /// Implicitly numbered 0, 1 and 2 and delivered to CG4_CallbackKeypad; reordering the
        /// members changes the numbers.
        /// </summary>
        public enum CG4KeypadType
        {
            CG4_KEYPAD_C_KEYS,
            CG4_KEYPAD_D_KEYS,
            CG4_KEYPAD_NONE
        }
        /// <summary>
        /// Six ints and one float, each four bytes wide, so the native struct is 28 bytes with no
        /// padding and the type is blittable. That lets the single-device getter take it as a raw
        /// pointer and the multi-device getter by ref, and both hand the library the address of the
        /// caller's struct. The setters take the whole struct by value, so changing one field while
        /// keeping the others means reading the current values first.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CgRollParameters
        {
            public int MaxFrameNumber;
            public int SlideDetectionStatus;
            public int SlidingPixelCounter;
            public float SlidingPercentageThreshold;
            public int SlidingSADMeanThreshlod;
            public int RollBackThreshold;
            public int CheckSensorThreshold;
        }

        /// <summary>
        /// Filled by CG4_Main_GetConnectedScanner. With no MarshalAs, each bool field crosses as a
        /// four-byte Win32 BOOL, so the native layout is eleven four-byte fields (44 bytes), and
        /// any nonzero native value reads as true.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CG4ScannerExist
        {
            public int nDevConnected;
            public bool bCS500i;
            public bool bCS500e;
            public bool bCSD450;
            public bool bCSD330;
            public bool bCSD200;
            public bool bCS500p;
            public bool bCS1000p;
            public bool bCSD100;
            public bool bCSD450k;
            public bool bCS1000e;
        }
        /// <summary>
        /// Filled by CG4_M_Main_GetConnectedScanner: thirteen int counters followed by ten
        /// four-byte scannerType entries, 92 bytes in all. The counters and the array are separate
        /// fields, so nothing here ties how many array entries are meaningful to nDevConnected.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CG4MScannerExist
        {
            public int nDevConnected;
            public int nCS500i;
            public int nCS500e;
            public int nCSD450;
            public int nCSD330;
            public int nCSD200;
            public int nCS500p;
            public int nCS1000p;
            public int nCSD100;
            public int nCSD450k;
            public int nCS1000e;
            public int nCSD301L;
            public int nCSD301B;
            /// <summary>
            /// The length must stay equal to the native array length. The marshaler copies exactly
            /// SizeConst entries.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_DEVICE_NUM, ArraySubType = UnmanagedType.I4)]
            public CG4ScannerType[] scannerType;
        }

        /// <summary>
        /// Filled by both GetDeviceInfo calls: one int followed by seven 128-byte text blocks, 900
        /// bytes natively. Each block has to be cut at its first NUL before it is used as a string.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CG4PropertyInfo
        {
            public int nResolution;                       // current capture resoltuion in DPI (500 or 1000)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szMaker;                      // Manufacturer Name(max length is 128byte)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szModel;                      // model name(max length is 128byte)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szInterfaceType;              // I/F type(max length is 128byte - always USB)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szSerial;                     // Serial No(max length is 128byte)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szVer;                        // Firmware Version(max length is 128byte)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szManDate;                    // Manufacturer Date(max length is 128byte)
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] szServDate;                   // Calibration Date(max length is 128byte)
        }

        /// <summary>
        /// Returned by both GetRunningInfo calls; eight bools at four bytes each plus the int make
        /// 36 bytes natively. Because bool fields make the struct non-blittable, the marshaler
        /// copies the values at call time, and later state changes are only seen by fetching the
        /// struct again.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CG4RunningInfo
        {
            public bool bIsInitialized;                           // 초기화 상태 체크                                     
            public bool bIsCapturing;                             // Capturing 중인 지 체크
            public bool bIsCaptureAbort;                          // Capture 중단하였는 지 체크
            public bool bAutoCapture;                             // 자동촬영인 지 체크
            public bool bAutoContrast;                            // 자동밝기인 지 체크
            public bool bStartPreview;                            // Preview callback 수행 중인 지 체크
            public bool bIsCaptureOK;                             // Capture OK 발생했는 지 체크
            public bool bIsStartRolling;                          // Roll을 수행하였는 지 체크
            public int nErrorCode;                              // 마지막 에러 코드
        }

        /// <summary>
        /// Models are numbered under a group entry with the same hundreds digit, e.g. CSD450K = 402
        /// under TWO_FINGER = 400 and CS1000P = 602 under PALM = 600. All values are explicit, so
        /// CS801B placed before PENDING = 800 has no effect. The enum crosses as a four-byte int,
        /// both as the argument of CG4_Main_Initialize and CG4_Main_FastStartup and as an I4
        /// element of CG4MScannerExist.scannerType.
        /// </summary>
        public enum CG4ScannerType
        {
            CG4_SCANNER_ONE_FINGER = 300,
            CG4_SCANNER_CSD301 = 301,
            CG4_SCANNER_CSD330 = 302,
            CG4_SCANNER_CSD200 = 303,
            CG4_SCANNER_CSD100 = 304,
            CG4_SCANNER_CSD301L = 305,
            CG4_SCANNER_CSD301B = 306,
            CG4_SCANNER_TWO_FINGER = 400,
            CG4_SCANNER_CSD450 = 401,
            CG4_SCANNER_CSD450K = 402,
            CG4_SCANNER_FOUR_FINGER = 500,
            CG4_SCANNER_CS500I = 501,
            CG4_SCANNER_CS500E = 502,
            CG4_SCANNER_CS1000E = 503,
            CG4_SCANNER_PALM = 600,
            CG4_SCANNER_CS500P = 601,
            CG4_SCANNER_CS1000P = 602,

            CG4_SCANNER_CS801B = 801,

            CG4_SCANNER_PENDING = 800,
            CG4_SCANNER_NULL = -1
        }
        /// <summary>
        /// Implicitly 0 to 3 and passed as the ledType argument of the SetLEDs and GetLEDs calls;
        /// reordering the members changes the numbers sent.
        /// </summary>
        public enum CG4LedType
        {
            CG4_LED_FINGER,
            CG4_LED_STATUS,
            CG4_LED_EXTEND,
            CG4_LED_NONE
        }

        /// <summary>
        /// Explicit 0, 1 and 2, carried in ImageData.Format as a four-byte int.
        /// </summary>
        public enum ImageFormat
        {
            IMG_FORMAT_GRAY = 0,
            IMG_FORMAT_RGB24 = 1,
            IMG_FORMAT_RGB32 = 2
        };

        /// <summary>
        /// Passed by value to both SetAutoCapInfo calls. The two leading ints fill the first eight
        /// bytes, so the double lands on an eight-byte boundary without padding and the struct is
        /// 40 bytes; one more int before the double would insert four padding bytes. C# does not
        /// apply the defaults noted in the comments: a new CG4AutoCapInfo is all zeros, so every
        /// field must be set before it is sent.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CG4AutoCapInfo
        {
            public int nLiveRes;                //Default 100
            public int nAutoCap_GreyLevel;      //Default 80
            public double dAutoCap_SquarePecent; //Adefault 0.01
            public int nAutoCap_Qua;            //Default 1
            public int nAutoCap_NoMoveFrames;   //Default 10
            public int nAutoCap_MaxDevCentX;    //Default 30
            public int nAutoCap_MaxDevCentY;    //Default 22
            public int nAutoCap_MaxDevGrey;
            public int nAutoCap_MaxDevSquare;
        }
        /// <summary>
        /// Filled by both GetAPIVersion calls with three NUL-padded 128-byte text blocks, 384 bytes
        /// natively.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct CG4ApiVersion
        {
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] Product;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] SdkVer;
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = CG4_MAX_STR_LEN)]
            public char[] MosaicVer;
        }

        /// <summary>
        /// Frame description that reaches the preview and result-image callbacks by value. Buffer
        /// is only an address: the struct carries no length, and nothing here keeps that memory
        /// alive after the callback returns, so pixels needed later are copied out, e.g. with
        /// Marshal.Copy, while the callback runs. The marshaled layout is 56 bytes on both 32-bit
        /// and 64-bit. On 32-bit there are four padding bytes before ResolutionX, and both have
        /// three after BitsPerPixel. IsFinal crosses as a four-byte BOOL.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        [Serializable()]
        public struct ImageData
        {
            public IntPtr Buffer;
            public UInt32 Width;
            public UInt32 Height;
            public double ResolutionX;
            public double ResolutionY;
            public double FrameTime;
            public Int32 Pitch;
            public Byte BitsPerPixel;
            public ImageFormat Format;
            public bool IsFinal;

            /// <summary>
            /// ValueType.ToString returns the full type name, CG4Essentials.APIWrapper+ImageData,
            /// so this prints no field values.
            /// </summary>
            public override String ToString()
            {
                return base.ToString();
            }
        };

        /// <summary>
        /// Public, static and not readonly, so it starts empty, any code may reassign it, and every
        /// reader sees the same single value.
        /// </summary>
        public static string PathDirectori = string.Empty;
        #region ... basic os api ...
        /// <summary>
        /// CharSet.Unicode binds this to SetDllDirectoryW. A CG4 import is resolved on its first
        /// call, so setting the directory before any CG4 function runs determines where the runtime
        /// finds CG4EssentialsApi.dll. The Win32 BOOL result comes back in an IntPtr, where zero
        /// means failure, and SetLastError makes the code readable through
        /// Marshal.GetLastWin32Error.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern IntPtr SetDllDirectory(
            string lpPathName);

        /// <summary>
        /// Binds LoadLibraryW. Loading the DLL by full path before the first CG4 call also works,
        /// because the later lookup by name finds the module already loaded. IntPtr.Zero means
        /// failure; Marshal.GetLastWin32Error gives the reason.
        /// </summary>
        [DllImport("kernel32", SetLastError = true, CharSet = CharSet.Unicode)]
        public static extern IntPtr LoadLibrary(String librayName);

        #endregion ... basic os api ...

        /// <summary>
        /// The ref struct travels as a pointer; because CG4ScannerExist contains bools it is not
        /// blittable, so the marshaler copies it out, lets the library write to that copy, and
        /// copies the result back into the caller's variable.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_GetConnectedScanner(ref CG4ScannerExist scannerExist);

        /// <summary>
        /// Each of the three blocks has to be cut at its first NUL before it is displayed.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_GetAPIVersion(ref CG4ApiVersion info);

        /// <summary>
        /// Counterpart of CG4_M_Main_GetRunningInfo without a handle argument.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_GetRunningInfo(ref CG4RunningInfo info);

        /// <summary>
        /// The scanner type crosses as its int value, e.g. 501 for CG4_SCANNER_CS500I. The
        /// handle-less calls that follow take no device argument, so native state alone decides
        /// which device they address.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_Initialize(CG4ScannerType ScannerType);

        /// <summary>
        /// Handle-less counterpart of CG4_M_Main_DeInitialize.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_DeInitialize();

        /// <summary>
        /// Takes the same CG4ScannerType argument as CG4_Main_Initialize.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_FastStartup(CG4ScannerType ScannerType);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_StandBy();

        /// <summary>
        /// nResolution arrives as a plain int DPI, alongside the seven NUL-padded text blocks.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Main_GetDeviceInfo(ref CG4PropertyInfo info);


        /************************************************************************/
        /*  Capture API                                                         */
        /************************************************************************/
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackObjectQuality([MarshalAs(UnmanagedType.IUnknown)] object Context, CG4ObjectCountState fingerCountState, ref CG4ObjectQualityState QualityArray, int qualityCount);

        /// <summary>
        /// Context is marshaled as a COM IUnknown pointer; a managed object sent out that way as a
        /// registration's Context comes back as that same managed object when the pointer returns.
        /// This lets a handler reach its owner without static state.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackPreviewImage([MarshalAs(UnmanagedType.IUnknown)] object Context, ImageData image);

        /// <summary>
        /// imageStatus and detectedObjects are raw ints; comparing imageStatus with ReturnCodes
        /// members needs a cast.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackResultImage([MarshalAs(UnmanagedType.IUnknown)] object Context, int imageStatus, ImageData image, CG4ImageType imageType,
                                                        int detectedObjects);

        /// <summary>
        /// Carries nothing but the context, so any image data has to come from the other callbacks
        /// or calls.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackTakingResultImage([MarshalAs(UnmanagedType.IUnknown)] object Context);

        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackFootSwitch([MarshalAs(UnmanagedType.IUnknown)] object Context);

        /// <summary>
        /// keypadType arrives as the int 0, 1 or 2 of CG4KeypadType.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackKeypad([MarshalAs(UnmanagedType.IUnknown)] object Context, CG4KeypadType keypadType);

        /// <summary>
        /// bIsExist crosses as a four-byte BOOL; any nonzero value reads as true.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.StdCall)]
        public delegate void CG4_CallbackDeviceIsConnected([MarshalAs(UnmanagedType.IUnknown)] object Context, bool bIsExist);


        /// <summary>
        /// The four int* parameters receive results. The caller passes addresses of locals inside
        /// an unsafe block, e.g. int w, h, rx, ry; CG4_Capture_SetMode(t, r, true, true, &amp;w,
        /// &amp;h, &amp;rx, &amp;ry). The two bools cross as four-byte BOOLs, and the resolution
        /// crosses as 500 or 1000.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_Capture_SetMode(CG4ImageType imageType, CG4ImageResolution imageResolution,
                             bool AutoCapture, bool AutoContrast,
                                 int* resultWidth, int* resultHeight, int* baseResolutionX, int* baseResolutionY);

        /// <summary>
        /// numberOfObjects is an int; nothing here checks it.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_Start(int numberOfObjects,        // 1, 2, 4, etc.
                                                                    bool AutoAcquireResultImage);     // true or false

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_Abort();

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_TakeResultImage();

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_AcquireResultImage();

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_OptimizeContrast();

        /************************************************************************/
        /*  Controls                                                         */
        /************************************************************************/
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_Controls_SetStateLEDs(CG4ImageType CapTypeApi, byte* StateLEDs);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Controls_SetLEDs(CG4LedType ledType, int ledValue);

        /// <summary>
        /// The library writes through ledValue, so the caller passes the address of an int local
        /// from an unsafe block.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_Controls_GetLEDs(CG4LedType ledType, int* ledValue);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Controls_Beeper(int BeepMode);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_SetCaptureOK();

        /// <summary>
        /// flag crosses as a four-byte BOOL.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_SetStartRollingFlag(
            bool flag);

        /// <summary>
        /// Because CgRollParameters is blittable, the address of a stack local can be passed
        /// directly: CgRollParameters p; CG4_Capture_GetRollParameters(&amp;p). The library then
        /// writes straight into p, and the marshaler makes no copy.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_Capture_GetRollParameters(
            CgRollParameters* para);

        /// <summary>
        /// The whole 28-byte struct is copied into the call, so later edits to the caller's
        /// variable have no effect until it is sent again.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_SetRollParameters(
          CgRollParameters para);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_Calibration();

        /// <summary>
        /// Both arguments pass through unchanged; an IntPtr can supply the first one through its
        /// ToPointer() method in an unsafe block.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_Controls_RegisterFootSwitchInfo(void* hWnd, UInt32 Msg);
        /************************************************************************/
        /*  Callback의 Context를 결정하기위해서는 UnmanagedType.IUnknown를    */
        /*  사용하여 C#의 Object형식으로 변환하는 지 유일한 방법                       */
        /*  Unmanage Interop형식중 Context로 이처럼 받은 타입이 유일함          */
        /*                                                                      */
        /*  MarshalAs Attribute 중							                        */
        /*  UnmanagedType.CustomMarshaler,		                                */
        /*  UnmanagedType.IDispatch,		                                        */
        /*  UnmanagedType.IInspectable,			                                */
        /*  UnmanagedType.IUnknown,				                                */
        /*  UnmanagedType.Interface,							                    */
        /*  UnmanagedType.IntPtr,								                */
        /*  UnmanagedType.LPStr,								                    */
        /*  UnmanagedType.LPStruct,								                */
        /*  UnmanagedType.LPTStr,								                    */
        /*  UnmanagedType.LPWStr,								                    */
        /*  UnmanagedType.U4 중 []	                                                */
        /*  UnmanagedType.IUnknown 만 허용함				                        */
        /*	허용 타입에 관한 참조 별첨 Attachment 07_Callback_Allow_Type			*/
        /************************************************************************/
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackPreviewImage(
        [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackPreviewImage callback,
        [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// The marshaler builds a native entry point for each delegate, and that entry point stays
        /// valid only while the delegate object is reachable. If the library keeps the pointer and
        /// calls it later, the delegate must be held in a field for as long as calls may arrive; an
        /// inline lambda can be collected, and the next native call then fails. With no
        /// CallingConvention given, the default Winapi is stdcall on Windows.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackTakingResultImage(
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackTakingResultImage callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// Delivers the same ImageData layout as the preview callback, plus the image type and two
        /// ints; the delegate lifetime rule above applies here and to every other Register call.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackResultImage(
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackResultImage callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackFootSwitch(
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackFootSwitch callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackKeypad(
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackKeypad callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackObjectQuality(
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackObjectQuality callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// The delegate receives only the context and a BOOL, so device details have to be fetched
        /// with the GetConnectedScanner or GetDeviceInfo calls.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Auto)]
        public static extern ReturnCodes CG4_Capture_RegisterCallbackDeviceIsConnected(
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackDeviceIsConnected callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// Only an address crosses; no length is passed, so the caller's buffer must be at least as
        /// large as whatever the library writes, and a managed array has to stay pinned (e.g. with
        /// a fixed statement) for the call.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_Capture_GetImageMask(byte* pImageMask);

        /// <summary>
        /// Sends a copy of the 40-byte struct; fields left unset go out as zeros.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_SetAutoCapInfo(
            CG4AutoCapInfo para);

        /// <summary>
        /// bAutoCapArea crosses as a four-byte BOOL; the four rectangle ints pass unchanged, with
        /// no range check here.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_SetAutoCapArea(bool bAutoCapArea, int xPos, int yPos, int width, int height);

        /// <summary>
        /// nFinMask passes through as a plain int.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_Capture_SetAutoCapFinMask(int nFinMask);




        /// <summary>
        /// Fills the thirteen counters and the fixed ten-entry scannerType array in one call, with
        /// copy-in and copy-back because the struct is not blittable.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_GetConnectedScanner(ref CG4MScannerExist scannerExist);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_GetAPIVersion(ref CG4ApiVersion info);

        /// <summary>
        /// The handle is the int that CG4_M_Main_Initialize wrote; this struct is the same 36-byte
        /// snapshot as in the single-device call.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_GetRunningInfo(int handle, ref CG4RunningInfo info);

        /// <summary>
        /// The library writes the new handle into the caller's int through the ref parameter. That
        /// int is then the first argument of every per-device CG4_M_ call until
        /// CG4_M_Main_DeInitialize receives it. deviceIndex is not checked against
        /// CG4_MAX_DEVICE_NUM here.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_Initialize(int deviceIndex, ref int handle);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_DeInitialize(int handle);

        /// <summary>
        /// Takes no handle, unlike CG4_M_Main_DeInitialize.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_DeInitializeAll();

        /// <summary>
        /// The answer comes back as a ReturnCodes value, not a bool.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_IsInitialized(int handle);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Main_GetDeviceInfo(int handle, ref CG4PropertyInfo info);

        /************************************************************************/
        /*  Capture API                                                         */
        /************************************************************************/

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_M_Capture_SetMode(int handle, CG4ImageType imageType, CG4ImageResolution imageResolution,
                             bool AutoCapture, bool AutoContrast,
                                 int* resultWidth, int* resultHeight, int* baseResolutionX, int* baseResolutionY);

        /// <summary>
        /// Same arguments as CG4_Capture_Start, preceded by the handle.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_Start(int handle, int numberOfObjects,        // 1, 2, 4, etc.
                                                                    bool AutoAcquireResultImage);     // true or false

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_Abort(int handle);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_TakeResultImage(int handle);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_AcquireResultImage(int handle);

        /// <summary>
        /// StateLEDs is a raw byte pointer passed with no length.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_M_Controls_SetStateLEDs(int handle, CG4ImageType CapTypeApi, byte* StateLEDs);

        /************************************************************************/
        /*  Controls                                                         */
        /************************************************************************/
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Controls_SetLEDs(int handle, CG4LedType ledType, int ledValue);

        /// <summary>
        /// ledValue receives its result through a pointer, as in the single-device GetLEDs.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_M_Controls_GetLEDs(int handle, CG4LedType ledType, int* ledValue);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Controls_Beeper(int handle, int BeepMode);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_SetCaptureOK(int handle);

        /// <summary>
        /// flag crosses as a four-byte BOOL after the handle.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_SetStartRollingFlag(int handle,
            bool flag);

        /// <summary>
        /// ref on a blittable struct pins the caller's variable and passes its address, so the
        /// library writes into it directly, the same native shape as the pointer form of the
        /// single-device getter.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_GetRollParameters(int handle,
             ref CgRollParameters para);

        /// <summary>
        /// Sends a 28-byte copy, just as the single-device setter does.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_SetRollParameters(int handle,
          CgRollParameters para);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_Calibration(int handle);

        /// <summary>
        /// Per-handle form of CG4_Controls_RegisterFootSwitchInfo; both pointer and message value
        /// pass through unchanged.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_M_Controls_RegisterFootSwitchInfo(int handle, void* hWnd, UInt32 Msg);
        /************************************************************************/
        /*  Callback의 Context를 결정하기위해서는 UnmanagedType.IUnknown를    */
        /*  사용하여 C#의 Object형식으로 변환하는 지 유일한 방법                       */
        /*  Unmanage Interop형식중 Context로 이처럼 받은 타입이 유일함          */
        /*                                                                      */
        /*  MarshalAs Attribute 중							                        */
        /*  UnmanagedType.CustomMarshaler,		                                */
        /*  UnmanagedType.IDispatch,		                                        */
        /*  UnmanagedType.IInspectable,			                                */
        /*  UnmanagedType.IUnknown,				                                */
        /*  UnmanagedType.Interface,							                    */
        /*  UnmanagedType.IntPtr,								                */
        /*  UnmanagedType.LPStr,								                    */
        /*  UnmanagedType.LPStruct,								                */
        /*  UnmanagedType.LPTStr,								                    */
        /*  UnmanagedType.LPWStr,								                    */
        /*  UnmanagedType.U4 중 []	                                                */
        /*  UnmanagedType.IUnknown 만 허용함				                        */
        /*	허용 타입에 관한 참조 별첨 Attachment 07_Callback_Allow_Type			*/
        /************************************************************************/
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackPreviewImage(int handle,
        [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackPreviewImage callback,
        [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// These per-handle registrations use CharSet.Ansi and the default Winapi convention. A
        /// delegate registered on several handles is one object, and it has to stay reachable for
        /// as long as any of those handles may call it.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackTakingResultImage(int handle,
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackTakingResultImage callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackResultImage(int handle,
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackResultImage callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackFootSwitch(int handle,
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackFootSwitch callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackKeypad(int handle,
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackKeypad callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackObjectQuality(int handle,
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackObjectQuality callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// bIsExist reaches the registered delegate as a four-byte BOOL, with the Context object
        /// passed here returned alongside it.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi)]
        public static extern ReturnCodes CG4_M_Capture_RegisterCallbackDeviceIsConnected(int handle,
            [MarshalAs(UnmanagedType.FunctionPtr)]CG4_CallbackDeviceIsConnected callback,
            [MarshalAs(UnmanagedType.IUnknown)]object Context);

        /// <summary>
        /// Same buffer-size rule as CG4_Capture_GetImageMask: no length crosses with the pointer.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern unsafe ReturnCodes CG4_M_Capture_GetImageMask(int handle, byte* pImageMask);

        /// <summary>
        /// The struct is copied by value, so unset fields are sent as zeros.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_SetAutoCapInfo(int handle,
            CG4AutoCapInfo para);

        /// <summary>
        /// bAutoCapArea crosses as a four-byte BOOL after the handle; the rectangle ints are not
        /// range-checked here.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_SetAutoCapArea(int handle, bool bAutoCapArea, int xPos, int yPos, int width, int height);

        /// <summary>
        /// nFinMask passes through unchanged as an int after the handle.
        /// </summary>
        [DllImport("CG4EssentialsApi.dll", CharSet = CharSet.Ansi, CallingConvention = CallingConvention.StdCall, BestFitMapping = true)]
        public static extern ReturnCodes CG4_M_Capture_SetAutoCapFinMask(int handle, int nFinMask);
    }

}
