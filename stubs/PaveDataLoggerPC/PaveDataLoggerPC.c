/* Stand-in for PaveDataLoggerPC.dll, the paver data logger's native library that reads binary
   ([BINLOGFILE]) logs; their format is not available here. Built as libPaveDataLoggerPC.so and
   mapped for Mono by PaveDataLoggerPC.dll.config. Every call answers that the file cannot be
   opened, so LogfileV4Bin/LogfileV5Bin end with their own "Verify() error code" exception. */

#define PDLO_FILE_NOT_OPENED 1u

unsigned int PDLO_Init() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_Exit() { return 0u; }
unsigned int PDLO_Verify() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_GetHeader() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_ModifyHeader() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_GetSensorDataBlock() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_GetRowCount() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_GetStationInfo() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_SetStationInfo() { return PDLO_FILE_NOT_OPENED; }
unsigned int PDLO_GetSensorMask() { return PDLO_FILE_NOT_OPENED; }
