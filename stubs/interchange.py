"""Stand-in for the registry's interchange web services (IXROVIK and ICTCMSO), a server not to be
had here. It listens on 127.0.0.1 (port: first argument, default 8091) with the GET routes that
SelbeNex builds. It issues a random to an officer's PID and card ID, a session key for a random it
issued with the card's answer, and answers lookups for that key from stubs/data/registry.txt (or
the file that AMI_REGISTRY_FILE names). Codes: "0" found, "1" not found, "2" refused."""
import base64
import json
import os
import secrets
import string
import sys
import threading
from http.server import BaseHTTPRequestHandler, ThreadingHTTPServer
from urllib.parse import unquote

REGISTRY = os.environ.get("AMI_REGISTRY_FILE") or os.path.join(os.path.dirname(os.path.abspath(__file__)), "data", "registry.txt")
ALPHANUMERIC = string.ascii_letters + string.digits
PERSON = {"pid": "key", "titleCode": "titleCode", "title": "titleDesc", "titleName": "titleName", "titleSex": "titleSex",
          "firstName": "firstName", "middleName": "middleName", "lastName": "lastName", "genderCode": "genderCode",
          "gender": "genderDesc", "dateofbirth": "dateOfBirth", "nationalityCode": "nationalityCode",
          "nationality": "nationalityDesc", "homestatusCode": "ownerStatusCode", "homestatus": "ownerStatusDesc",
          "personstatusCode": "statusOfPersonCode", "personstatus": "statusOfPersonDesc", "moveindate": "dateOfMoveIn",
          "age": "age", "fatherpid": "fatherPersonalID", "motherpid": "motherPersonalID", "fathername": "fatherName",
          "mothername": "motherName", "fathernationalityCode": "fatherNationalityCode",
          "fathernationality": "fatherNationalityDesc", "mothernationalityCode": "motherNationalityCode",
          "mothernationality": "motherNationalityDesc", "changenationality": "changeNationalityDesc",
          "changenationalitydate": "changeNationalityDate", "houseid": "houseID", "housenumber": "house.houseNo",
          "moo": "house.villageNo", "alley": "house.alleyWayDesc", "soi": "house.alleyDesc", "road": "house.roadDesc",
          "subdistrict": "house.subdistrictDesc", "district": "house.districtDesc", "province": "house.provinceDesc",
          "ZipCode": "house.zipCode", "reserve": "reserve", "englishTitleName": "englishTitleDesc",
          "englishFirstName": "englishFirstName", "englishMiddleName": "englishMiddleName",
          "englishLastName": "englishLastName"}
HOUSE = {"HouseID": "key", "DepartmentName": "rcodeDesc", "DepartmentNameCode": "rcodeCode", "HouseNumber": "houseNo",
         "Moo": "villageNo", "Alley": "alleyWayDesc", "AlleyCode": "alleyWayCode", "Soi": "alleyDesc",
         "SoiCode": "alleyCode", "Road": "roadDesc", "RoadCode": "roadCode", "Subdistrict": "subdistrictDesc",
         "SubdistrictCode": "subdistrictCode", "District": "districtDesc", "DistrictCode": "districtCode",
         "Province": "provinceDesc", "ProvinceCode": "provinceCode", "HouseType": "houseTypeDesc",
         "HouseTypeCode": "houseType", "BuildingApproveDate": "buildingApproveDate", "ExpireDate": "expireDate",
         "HousingName": "housingName", "BuildingName": "buildingName", "BuildingLocation": "buildingLocation",
         "ZipCode": "zipCode", "HouseManner": "houseManner", "HouseSize": "houseSize", "LivingSize": "livingSize",
         "LandHoldingDocument": "landHoldingDocument", "LandHoldingNumber": "landHoldingNumber",
         "LandHoldingSize": "landHoldingSize", "TelephoneNumber": "telephoneNumber",
         "DocumentNumberOfApproval": "documentNumberOfApproval", "CommunityName": "communityName"}


def load_registry():
    records = []
    with open(REGISTRY, encoding="utf-8") as f:
        for line in f:
            parts = line.rstrip("\r\n").split("|")
            if line.startswith("#") or len(parts) < 2:
                continue
            fields = dict(p.split("=", 1) for p in parts[2:] if "=" in p)
            fields["key"] = parts[1]
            records.append((parts[0], fields))
    return records


RECORDS = load_registry()
randoms = set()
keys = set()
lock = threading.Lock()


def find(kind, key):
    return next((r for k, r in RECORDS if k == kind and r["key"] == key), None)


def shaped(mapping, record):
    house = find("house", record.get("houseID", "")) or {}
    return {name: (house if source.startswith("house.") else record).get(source.replace("house.", ""), "")
            for name, source in mapping.items()}


def token():
    return "".join(secrets.choice(ALPHANUMERIC) for _ in range(32))


def not_found():
    return {"code": "1", "message": "DATA NOT FOUND"}


def random_service(pid, cid, _office_id=""):
    bin_text = token()
    with lock:
        randoms.add((pid, cid, bin_text))
    hex_text = bin_text.encode().hex().upper()
    return {"code": "0", "message": "", "PID": pid, "CID": cid, "Random": hex_text, "RandomLength": str(len(hex_text)),
            "RandomBin": bin_text, "RandomBinLength": str(len(bin_text))}


def authen_service(pid, cid, random_bin, answer, answer_length):
    reply = {"code": "2", "message": "RANDOM NOT ISSUED", "AuthenticationString": "", "AuthenticationStringLength": "0",
             "AuthenRBUF": "", "AuthenRBUFLength": "0", "AuthenRetB": ""}
    with lock:
        if (pid, cid, random_bin) not in randoms:
            return reply
        if not answer or str(len(answer)) != answer_length:
            reply["message"] = "CARD ANSWER INVALID"
            return reply
        randoms.discard((pid, cid, random_bin))
        key = token()
        keys.add((pid, cid, key))
    reply.update(code="0", message="", AuthenticationString=key, AuthenticationStringLength=str(len(key)),
                 AuthenRBUF=answer, AuthenRBUFLength=answer_length, AuthenRetB="0")
    return reply


def person_information(target):
    person = find("person", target)
    return dict(shaped(PERSON, person), code="0", message="") if person else not_found()


def person_by_name(first_name, last_name, record_number):
    matches = [r for k, r in RECORDS if k == "person" and r["firstName"] == first_name and r["lastName"] == last_name]
    number = int(record_number) if record_number.isdigit() and int(record_number) > 0 else 1
    if number > len(matches):
        return not_found()
    return dict(shaped(PERSON, matches[number - 1]), code="0", message="", recordNumber=str(number),
                totalRecord=str(len(matches)))


def house_information(target):
    person = find("person", target)
    house = find("house", person["houseID"]) if person else None
    return dict(shaped(HOUSE, house), code="0", message="") if house else not_found()


def person_in_house(target):
    person = find("person", target)
    if not person:
        return not_found()
    members = [{"personalID": r["key"], "fullName": r["fullnameAndRank"], "gender": r["genderDesc"], "age": r["age"],
                "statusOfPersonDesc": r["statusOfPersonDesc"]}
               for k, r in RECORDS if k == "person" and r["houseID"] == person["houseID"]]
    return {"code": "0", "message": "", "PID": target, "total": str(len(members)), "PersonalInHouseList": members}


def document_request(target):
    person = find("person", target)
    if not person:
        return not_found()
    items = [{"documentNumber": r["key"], "personalID": target, "issueDate": r["issueDate"],
              "firstName": person["firstName"], "lastName": person["lastName"]}
             for k, r in RECORDS if k == "document" and r["personalID"] == target]
    return {"code": "0", "message": "", "pid": target, "Item": items}


def image_of(person):
    if not person:
        return not_found()
    with open(os.path.join(os.path.dirname(REGISTRY), person["photo"]), "rb") as f:
        image = base64.b64encode(f.read()).decode()
    return {"code": "0", "message": "", "PID": person["key"], "MineType": "image/jpeg", "Image": image}


def image_by_document(target):
    document = find("document", target)
    return image_of(find("person", document["personalID"]) if document else None)


LOOKUPS = {
    "IXROVIKDOPInterChange.RequestPersonalInformation.svc/IXROVIKRequestPersonalInformationService": person_information,
    "IXROVIKDOPInterChange.RequestHouseInformation.svc/IXROVIKRequestHouseInformationService": house_information,
    "ICTCMSODOPInterChange.RequestPersonalInformationByName.svc/ICTCMSORequestPersonalInformationByNameService": person_by_name,
    "ICTCMSODOPInterChange.RequestPersonalInHouse.svc/ICTCMSORequestPersonalInHouseService": person_in_house,
    "ICTCMSODOPInterChange.RequestIDCardRequestDocumentInformation.svc/ICTCMSORequestIDCardRequestDocumentService": document_request,
    "ICTCMSODOPInterChange.RequestPersonalImage.svc/ICTCMSORequestPersonalImageService": image_by_document,
    "ICTCMSODOPInterChange.RequestPersonalImageByPID.svc/ICTCMSORequestPersonalImageByPIDService":
        lambda target: image_of(find("person", target)),
}
SESSIONS = {
    "IXROVIKDOPInterChange.RequestRandom.svc/IXROVIKRequestRandomService": random_service,
    "ICTCMSODOPInterChange.RequestRandom.svc/ICTCMSORequestRandomService": random_service,
    "IXROVIKDOPInterChange.RequestAuthen.svc/IXROVIKRequestAuthenticationService": authen_service,
    "ICTCMSODOPInterChange.RequestAuthen.svc/ICTCMSORequestAuthenticationService": authen_service,
}


def answer(path):
    """The reply for a GET path: service/data/user/password/PID/card ID/values, or None."""
    service, _, data = path.lstrip("/").partition("/data/")
    segments = [unquote(s) for s in data.split("/")]
    if len(segments) < 4:
        return None
    pid, cid, values = segments[2], segments[3], segments[4:]
    try:
        if service in SESSIONS:
            return SESSIONS[service](pid, cid, *values)
        if service in LOOKUPS:
            with lock:
                allowed = (pid, cid, values[0]) in keys
            return LOOKUPS[service](*values[1:]) if allowed else {"code": "2", "message": "AUTHENTICATION KEY NOT ISSUED"}
    except TypeError:
        return None
    return None


class Handler(BaseHTTPRequestHandler):
    def do_GET(self):
        reply = answer(self.path.split("?")[0])
        body = json.dumps(reply, ensure_ascii=False).encode()
        self.send_response(200 if reply else 404)
        self.send_header("Content-Type", "application/json; charset=utf-8")
        self.send_header("Content-Length", str(len(body)))
        self.end_headers()
        self.wfile.write(body)


if __name__ == "__main__":
    port = int(sys.argv[1]) if len(sys.argv) > 1 else 8091
    print("Interchange stand-in on 127.0.0.1:%d" % port, flush=True)
    ThreadingHTTPServer(("127.0.0.1", port), Handler).serve_forever()
