/* Stand-in for AccDateAndTime.dll, the client of the disk-serial service that frmRegistration.GetHddSerialNumber
 * (002_GarvoTia) asks for the hard-disk serial number (exported as _GetNumber@12; Mono binds it to GetNumber
 * through the dllentry in GarvoTia.dll.config). The service and its server do not exist here, so every request
 * ends as the client reports a server it cannot reach: 6, and the response buffer stays untouched. */

#define DAT_GETNUMBER_COMM_CONNECT_FAIL 6 /* connecting to server failed */
#define DAT_GETNUMBER_INVALID_PARAM 9     /* invalid parameter */

/* request: hex text of the encoded request; response: buffer of responseBufLength characters for the hex answer. */
int GetNumber(const char *request, char *response, int responseBufLength)
{
    if (request == 0 || *request == 0 || response == 0 || responseBufLength <= 0)
        return DAT_GETNUMBER_INVALID_PARAM;
    return DAT_GETNUMBER_COMM_CONNECT_FAIL;
}
