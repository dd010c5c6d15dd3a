/*
 * Translates device tokens into port indices and access-point tokens for the controller.
 * TokenToIDLegacy resolves a door, IDPoint or access-point token to port index 0 or 1. It first
 * checks for naming patterns in the token itself. Otherwise it follows the records in
 * _accessPointsLegacy to an IDPoint token and finds the IO port in _ioAssign that lists that
 * token. IDTokenToAPToken and IDTokenToAPTokenLegacy do a reverse lookup in _accessPoints or
 * _accessPointsLegacy, finding the access point that owns a given IDPoint token. The methods only
 * read these arrays, so the arrays must be filled before any call; a failed lookup returns -1 or
 * an empty string.
 */
using AxisInterface.AxisIOService;
using AxisInterface.PACSAxisService;
using AxisInterface.PACSServiceLegacy;
using IS2000Common.BaseClass;
using System;
using System.Linq;
using System.ServiceModel;

namespace AxisInterface
{
    // Axisとの通信処理を担うクラス
    partial class AxisController : WebAccessControlController
    {
        /// <summary>
        /// Returns 0 for the first port group, 1 for the second, and -1 when nothing matches or
        /// tType is not one of the three handled values. The token must not be null because
        /// Contains is called on it.
        /// </summary>
        private int TokenToIDLegacy(string token, TokenType tType)
        {
            // Stays -1 unless one of the port-name checks below sets it.
            int id = -1;
            string pointTokenStr = string.Empty;
            PACSServiceLegacy.AccessPoint ap = null;
            bool findFlg = false;

            // ポートに直接リーダー・REXが接続されている形式のトークンはここで判定させる
            if (token.Contains("_Door_1") || token.Contains("_AP_Door1_Reader") || token.Contains("_AP_Door1_REX") || token.Contains("_Reader_1") || token.Contains("_REX_1") ||
                token.Contains("Reader_IN") || token.Contains("REX_IN") || token.Contains("_AP_DoorIN"))
            {
                // These substring checks run before tType is looked at. A token containing
                // "_Reader_1" therefore returns 0 even if it was passed as an access-point token.
                return 0;
            }

            // This group is only tested after the first one. A token carrying markers of both,
            // such as "A_Door_1_Door_2", returns 0.
            if (token.Contains("_Door_2") || token.Contains("_AP_Door2_Reader") || token.Contains("_AP_Door2_REX") || token.Contains("_Reader_2") || token.Contains("_REX_2") ||
                token.Contains("Reader_OUT") || token.Contains("REX_OUT") || token.Contains("_AP_DoorOUT"))
            {
                return 1;
            }

            // Each case reduces its input to one IDPoint token and then runs the same port-name
            // search over _ioAssign.
            switch (tType)
            {
                // ドアトークンの場合、IDPointトークンからドアの情報を取得する
                case TokenType.DoorToken:
                    // トークンに紐付くIDPointのトークンを取得
                    for (int i = 0; i < _accessPointsLegacy.Length; i++)
                    {
                        // Door tokens are compared with the Entity field, while access-point
                        // tokens further down are compared with the token field.
                        if (_accessPointsLegacy[i].Entity == token)
                        {
                            ap = _accessPointsLegacy[i];
                            break;
                        }
                    }
                    // Leaving the switch here returns -1 when the door has no access point or no
                    // IdPoint devices.
                    if (ap == null || ap.IdPointDevice == null)
                    {
                        break;
                    }
                    // Only the first IdPointDevice entry is used. An empty array makes this index
                    // throw.
                    pointTokenStr = ap.IdPointDevice[0].IdPoint;

                    // IOポートに紐付いているIDPointトークンと一致があるか探す
                    for (int i = 0; i < _ioAssign.Length; i++)
                    {
                        // Ports with no IoUser list are skipped.
                        if (_ioAssign[i].IoUser != null)
                        {
                            foreach (IoUser pData in _ioAssign[i].IoUser)
                            {
                                if (pData.token == pointTokenStr)
                                {
                                    // Names are compared exactly and case-sensitively. If a
                                    // matching token sits on a port in neither list, the search
                                    // goes on to later ports.
                                    if (_ioAssign[i].IoName == "H1" || _ioAssign[i].IoName == "IN2" || _ioAssign[i].IoName == "Wiegand1" || _ioAssign[i].IoName == "Ser0fd" || _ioAssign[i].IoName == "Ser0hd")
                                    {
                                        id = 0;
                                        findFlg = true;
                                        break;
                                    }
                                    else if (_ioAssign[i].IoName == "H2" || _ioAssign[i].IoName == "IN4" || _ioAssign[i].IoName == "Wiegand2" || _ioAssign[i].IoName == "Ser2fd" || _ioAssign[i].IoName == "Ser2hd")
                                    {
                                        id = 1;
                                        findFlg = true;
                                        break;
                                    }
                                }
                            }
                        }
                        // Without this check the search would continue and a later port could
                        // overwrite id.
                        if (findFlg)
                        {
                            // 一致したIDPointトークンがあったら探索を終了
                            break;
                        }
                    }
                    break;
                // IDPointトークンの場合、IOポートと一致するか探す
                case TokenType.IDPointToken:
                    // An IDPoint token needs no translation, so it is searched for directly.
                    pointTokenStr = token;

                    // IOポートに紐付いているIDPointトークンと一致があるか探す
                    for (int i = 0; i < _ioAssign.Length; i++)
                    {
                        if (_ioAssign[i].IoUser != null)
                        {
                            foreach (IoUser pData in _ioAssign[i].IoUser)
                            {
                                if (pData.token == pointTokenStr)
                                {
                                    // Uses the same port-name lists as the door case, so both
                                    // cases must be edited together.
                                    if (_ioAssign[i].IoName == "H1" || _ioAssign[i].IoName == "IN2" || _ioAssign[i].IoName == "Wiegand1" || _ioAssign[i].IoName == "Ser0fd" || _ioAssign[i].IoName == "Ser0hd")
                                    {
                                        id = 0;
                                        findFlg = true;
                                        break;
                                    }
                                    else if (_ioAssign[i].IoName == "H2" || _ioAssign[i].IoName == "IN4" || _ioAssign[i].IoName == "Wiegand2" || _ioAssign[i].IoName == "Ser2fd" || _ioAssign[i].IoName == "Ser2hd")
                                    {
                                        id = 1;
                                        findFlg = true;
                                        break;
                                    }
                                }
                            }
                        }
                        if (findFlg)
                        {
                            // 一致したIDPointトークンがあったら探索を終了
                            break;
                        }
                    }
                    break;
                // APトークンの場合、IDPointトークンを経由してドアの情報を取得する
                case TokenType.AccessPointToken:
                    // トークンに紐付くIDPointのトークンを取得
                    ap = null;
                    for (int i = 0; i < _accessPointsLegacy.Length; i++)
                    {
                        // Unlike the door case, the token field is used here. For example, a
                        // door's token that matches only an Entity value gives -1 in this case.
                        if (_accessPointsLegacy[i].token == token)
                        {
                            ap = _accessPointsLegacy[i];
                            break;
                        }
                    }
                    // A missing access point or device list skips the search, which leaves id at
                    // -1.
                    if (ap != null && ap.IdPointDevice != null)
                    {
                        // Only the first IdPoint device of the access point decides the port.
                        pointTokenStr = ap.IdPointDevice[0].IdPoint;

                        // IOポートに紐付いているIDPointトークンと一致があるか探す
                        for (int i = 0; i < _ioAssign.Length; i++)
                        {
                            if (_ioAssign[i].IoUser != null)
                            {
                                foreach (IoUser pData in _ioAssign[i].IoUser)
                                {
                                    if (pData.token == pointTokenStr)
                                    {
                                        // Same port-name mapping as the other two cases; H1 with a
                                        // matching user gives 0, H2 gives 1.
                                        if (_ioAssign[i].IoName == "H1" || _ioAssign[i].IoName == "IN2" || _ioAssign[i].IoName == "Wiegand1" || _ioAssign[i].IoName == "Ser0fd" || _ioAssign[i].IoName == "Ser0hd")
                                        {
                                            id = 0;
                                            findFlg = true;
                                            break;
                                        }
                                        else if (_ioAssign[i].IoName == "H2" || _ioAssign[i].IoName == "IN4" || _ioAssign[i].IoName == "Wiegand2" || _ioAssign[i].IoName == "Ser2fd" || _ioAssign[i].IoName == "Ser2hd")
                                        {
                                            id = 1;
                                            findFlg = true;
                                            break;
                                        }
                                    }
                                }
                            }
                            if (findFlg)
                            {
                                // 一致したIDPointトークンがあったら探索を終了
                                break;
                            }
                        }
                    }
                    break;
            }

            return id;
        }

        /// <summary>
        /// Scans _accessPoints in array order and returns the token of the first access point whose
        /// IdPoint devices include the given token. It uses the PACSAxisService types rather than
        /// the legacy ones.
        /// </summary>
        private string IDTokenToAPToken(string token)
        {
            string apToken = String.Empty;
            bool findFlg = false;

            for (int i = 0; i < _accessPoints.Length; i++)
            {
                // Access points without IdPoint devices cannot match and are passed over.
                if (_accessPoints[i].IdPointDevice != null)
                {
                    foreach (PACSAxisService.IdPointDevice pData in _accessPoints[i].IdPointDevice)
                    {
                        if (token == pData.IdPoint)
                        {
                            apToken = _accessPoints[i].token;
                            findFlg = true;
                            break;
                        }
                    }
                    // Stops at the first hit, so an IdPoint listed under several access points
                    // resolves to the earliest one in the array.
                    if (findFlg)
                    {
                        break;
                    }
                }
            }

            // The result is an empty string when no access point lists the token; callers can use
            // that to detect a miss.
            return apToken;
        }


        /// <summary>
        /// Same search as IDTokenToAPToken, but over _accessPointsLegacy and the PACSServiceLegacy
        /// types.
        /// </summary>
        private string IDTokenToAPTokenLegacy(string token)
        {
            string apToken = String.Empty;
            bool findFlg = false;

            for (int i = 0; i < _accessPointsLegacy.Length; i++)
            {
                if (_accessPointsLegacy[i].IdPointDevice != null)
                {
                    // The legacy IdPointDevice type is a separate class with the same IdPoint
                    // field, which is why this loop is written again rather than shared.
                    foreach (PACSServiceLegacy.IdPointDevice pData in _accessPointsLegacy[i].IdPointDevice)
                    {
                        if (token == pData.IdPoint)
                        {
                            apToken = _accessPointsLegacy[i].token;
                            findFlg = true;
                            break;
                        }
                    }
                    if (findFlg)
                    {
                        break;
                    }
                }
            }

            // Returns an empty string when no legacy access point owns the token.
            return apToken;
        }
    }
}
