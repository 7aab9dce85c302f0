/* STAND-IN for the RMS client DLL lsapiw32.dll: MainForm only loads and frees it, so this
 * builds to an empty shared object named lsapiw32.dll beside EMSAct.exe. */
int lsapiw32_stand_in;
