' Declares the WCF service contract for a JSON-over-HTTP API that covers sign-in, lookup lists for
' hospitals, wards, doctors and departments, and inpatient records such as notes, diagnoses,
' prescriptions, vitals, service entries, references and discharge steps. Every operation carries
' WebInvoke, whose default HTTP method is POST, so each route is called with POST and, where the
' method has a parameter, takes one request object as the body. BodyStyle Bare means the body JSON
' is the request type itself and the reply is the returned object itself, with no wrapper named
' after the parameter or method. ResponseFormat is Json on every route, while RequestFormat is
' left at its default. The contract fixes routes, input types and output types, and the
' implementing class supplies all behavior.
Imports System.ServiceModel
Imports System.ServiceModel.Web

Namespace EmrAPI
    ''' <summary>
    ''' ServiceContract lets a WCF host expose this interface. The WebInvoke routes below only take
    ''' effect on an endpoint that uses web HTTP dispatch, because that behavior is what reads
    ''' UriTemplate and the format settings.
    ''' </summary>
    <ServiceContract()>
    Public Interface IEmrAPI

        ''' <summary>
        ''' The first auth route. It takes a LoginRequest body and returns LoginInfo rather than the
        ''' GenericResponse used by the other two auth routes. Changing any UriTemplate changes the
        ''' URL that clients post to.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/auth/login",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function Login(loginRequest As LoginRequest) As LoginInfo

        ''' <summary>
        ''' Logout and ChangePassword both return GenericResponse, so any change to that class
        ''' alters the JSON shape of both routes at once.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/auth/logout",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function Logout(logoutRequest As LogoutRequest) As GenericResponse

        ''' <summary>
        ''' Bare style allows only one unwrapped body parameter per operation. Adding a second
        ''' parameter that the UriTemplate does not bind would make WCF reject the contract when the
        ''' service opens, unless BodyStyle were changed to a wrapped style.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/auth/change_password",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function ChangePassword(changePwdRequest As ChangePwdRequest) As GenericResponse

        ''' <summary>
        ''' This method takes no parameter, so nothing is read from the request body. Because it
        ''' uses WebInvoke rather than WebGet, clients must still send POST.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/hospital_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetHospitalList() As HospitalList

        ''' <summary>
        ''' The early home routes return types named with a List suffix, such as NsList and
        ''' HospitalList. GetInPatient, GetAppMenu and the later home routes return types named with
        ''' a Response suffix instead.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/ns_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetNSList(nsListRequest As NsListRequest) As NsList

        ''' <summary>
        ''' Doctor data is also served by GetDeptDoctorList and GetDoctorDetails, each under its own
        ''' route with its own request and response types. Changing one of these leaves the others
        ''' unaffected.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/doctor_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetDoctorList(doctorListRequest As DoctorListRequest) As DoctorList

        ''' <summary>
        ''' The department filter arrives as a DepartmentListRequest body. The client gets back the
        ''' DepartmentList object serialized directly, with no envelope around it.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/department_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetDepartmentList(departmentListRequest As DepartmentListRequest) As DepartmentList

        ''' <summary>
        ''' The parameter has the same name as its type, which VB accepts. Because the body is Bare,
        ''' the parameter name never appears in the JSON, so renaming it does not affect clients;
        ''' only the members of the type do.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/patienttype_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetPatientTypeList(PatientTypeListRequest As PatientTypeListRequest) As PatientTypeList

        ''' <summary>
        ''' Lists inpatients for the filter in an IPListRequest. This is a separate route from
        ''' GetInPatient, which sits under the path segment inpatient and not inpatient_list.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/inpatient_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetInPatientList(ipListRequest As IPListRequest) As InPatientList

        ''' <summary>
        ''' Returns one InPatientResponse for an InPatientRequest body. Its route differs from the
        ''' list route only in the last path segment, so these two templates must stay distinct for
        ''' dispatch to tell them apart.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/inpatient",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetInPatient(ipListRequest As InPatientRequest) As InPatientResponse
        ''' <summary>
        ''' Serves the app menu under the home routes. GetMenuList, further down, is a separate
        ''' route under inpatient with its own MenuListRequest and MenuListResponse types.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/appmenu",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetAppMenu(appMenuRequest As AppMenuRequest) As AppMenuResponse
        ''' <summary>
        ''' ByVal is already the VB default, so whether a parameter in this contract spells it out
        ''' makes no difference to the contract or to the JSON. Here the body is a
        ''' NurseNotesListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/nursenote_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetNurseNotes(ByVal appMenuRequest As NurseNotesListRequest) As NurseNotesListResponse
        ''' <summary>
        ''' The body is the NurseNote type itself rather than a separate request class. Any field
        ''' added to NurseNote therefore also becomes accepted input on this route.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/nursenote_add",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function AddNurseNote(nurseNote As NurseNote) As NurseNoteResponse

        ''' <summary>
        ''' Like AddNurseNote, this route takes the entity type DietBooking directly as its body and
        ''' answers with a DietBookingResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
             UriTemplate:="/v1/inpatient/dietbooking_add",
             BodyStyle:=WebMessageBodyStyle.Bare,
             ResponseFormat:=WebMessageFormat.Json
         )>
        Function AddDietBooking(DietBook As DietBooking) As DietBookingResponse

        ''' <summary>
        ''' Reads progress notes for the filter in a ProgressNotesListRequest. Notes are added
        ''' through the separate progressnote_add route.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/progressnote_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetProgressNotes(progressNoteRequest As ProgressNotesListRequest) As ProgressNotesListResponse
        ''' <summary>
        ''' Writes a progress note. Its input type, ProgressNoteRequest, differs from the
        ''' ProgressNotesListRequest used by the list route.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/progressnote_add",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function AddProgressNote(ByVal progressNote As ProgressNoteRequest) As ProgressNoteResponse
        ''' <summary>
        ''' Looks up ICD descriptions. The add route below uses its own IcdDescriptionAddListRequest
        ''' type, so the lookup and the write do not share a model.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/icd_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json
        )>
        Function GetIcdDescriptionList(ByVal icdDescriptionListRequest As IcdDescriptionListRequest) As IcdDescriptionListResponse

        ''' <summary>
        ''' Records diagnoses from an IcdDescriptionAddListRequest and answers with an
        ''' IcdDescriptionAddListResponse. Only the route name calls this a diagnosis; the types are
        ''' named after ICD descriptions.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/diagnosis_add",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddDiagnosis(ByVal icdDescriptionAddRequestList As IcdDescriptionAddListRequest) As IcdDescriptionAddListResponse


        ''' <summary>
        ''' GetDiagnosisList and GetPreviousDiagnosisList take the same request type and return the
        ''' same response type. Only the route and method differ, so the implementation must tell
        ''' current from previous by which method was called.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/diagnosis_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetDiagnosisList(ByVal diagnosisListRequest As DiagnosisListRequest) As DiagnosisListResponse

        ''' <summary>
        ''' Same input and output shapes as diagnosis_list, so a change to DiagnosisListRequest or
        ''' DiagnosisListResponse affects both routes.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_diagnosis_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousDiagnosisList(ByVal diagnosisListRequest As DiagnosisListRequest) As DiagnosisListResponse

        ''' <summary>
        ''' One route serves both adding and removing favourites. Since the URL and method are the
        ''' same for both, the choice can only be carried inside the
        ''' DiagnosisFavouritesAddRequestList body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/diagnosis_favourites_add_remove",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddRemoveDiagnosisFavourites(ByVal diagnosisFavouritesAddRequestList As DiagnosisFavouritesAddRequestList) As DiagnosisFavouritesAddResponse

        ''' <summary>
        ''' Procedure lookup takes a ProcedureListRequest. Procedure requests themselves go through
        ''' add_procedure_request further down.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/procedure_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetProceduresList(ByVal procedureListRequest As ProcedureListRequest) As ProcedureListResponse

        ''' <summary>
        ''' Writes investigations from an InvestigationAddListRequest and answers with an
        ''' InvestigationAddListResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/investigation_add",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddInvestigation(ByVal investigationAddListRequest As InvestigationAddListRequest) As InvestigationAddListResponse

        ''' <summary>
        ''' Returns InvestigationListResponse, the same type that the template route returns, so
        ''' both routes produce the same JSON shape.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/investigation_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetInvestigationList(ByVal investigationListRequest As InvestigationListRequest) As InvestigationListResponse

        ''' <summary>
        ''' Takes an InvestigationTemplateListRequest but replies with the shared
        ''' InvestigationListResponse. A change to that response class alters both investigation
        ''' list routes.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/investigation_template_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetInvestigationTemplateList(ByVal investigationTemplateListRequest As InvestigationTemplateListRequest) As InvestigationListResponse

        ''' <summary>
        ''' Adds or removes investigation favourites through one route; the choice between the two
        ''' must be carried in the body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/investigation_favourites_add_remove",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddRemoveInvestigationFavourites(ByVal investigationFavouritesAddRequestList As InvestigationFavouritesAddRequestList) As InvestigationFavouritesAddListResponse

        ''' <summary>
        ''' Generic lookup for the inpatient routes. The nurse routes use a separate
        ''' nurse_generic_list with its own request and response types.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/generic_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetGenericList(ByVal genericListRequest As GenericListRequest) As GenericListResponse

        ''' <summary>
        ''' Medicine lookup for a MedicineListRequest. This is separate from nurse_medicine_list,
        ''' which has its own types.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/medicine_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetMedicineList(ByVal medicineListRequest As MedicineListRequest) As MedicineListResponse

        ''' <summary>
        ''' Route lookup. Each lookup from generic_list to pharmacy_list has its own request and
        ''' response pair, so changing one does not change another.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/route_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetRouteList(ByVal routeListRequest As RouteListRequest) As RouteListResponse

        ''' <summary>
        ''' Unit-of-measure lookup, following the same one-body, JSON-reply pattern as the other
        ''' lookups.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/uom_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetUOMList(ByVal uomListRequest As UomListRequest) As UomListResponse

        ''' <summary>
        ''' Remarks lookup from a RemarksListRequest body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/remarks_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetRemarksList(ByVal remarksListRequest As RemarksListRequest) As RemarksListResponse

        ''' <summary>
        ''' Frequency lookup. A separate editing list for frequencies is served by
        ''' medicine_frequency_editing_list.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/frequency_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetFrequencyList(ByVal frequencyListRequest As FrequencyListRequest) As FrequencyListResponse

        ''' <summary>
        ''' Pharmacy lookup from a PharmacyListRequest body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/pharmacy_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPharmacyList(ByVal pharmacyListRequest As PharmacyListRequest) As PharmacyListResponse

        ''' <summary>
        ''' Lists prescriptions for a PrescriptionListRequest. Additions go through
        ''' prescription_add.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/prescription_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPrescriptionList(ByVal prescriptionListRequest As PrescriptionListRequest) As PrescriptionListResponse

        ''' <summary>
        ''' Reads prescription settings as a PrescriptionSettingResponse for the given
        ''' PrescriptionSettingRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/prescription_settings",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPrescriptionSettings(ByVal prescriptionSettingRequest As PrescriptionSettingRequest) As PrescriptionSettingResponse

        ''' <summary>
        ''' Writes prescriptions from a PrescriptionAddListRequest and answers with a
        ''' PrescriptionAddListResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/prescription_add",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddPrescription(ByVal prescriptionAddListRequest As PrescriptionAddListRequest) As PrescriptionAddListResponse

        ''' <summary>
        ''' Adds or removes prescription favourites through one route, with the choice carried in
        ''' the body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/prescription_favourites_add_remove",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddRemovePrescriptionFavourites(ByVal prescriptionFavouritesAddRequestList As PrescriptionFavouritesAddRequestList) As PrescriptionFavouritesAddListResponse

        ''' <summary>
        ''' Returns medicine frequencies for editing, as distinct from the plain frequency_list
        ''' lookup above.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/medicine_frequency_editing_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetMedicineFrequencyEditingList(ByVal medicineFrequencyListRequest As MedicineFrequencyListRequest) As MedicineFrequencyListResponse

        ''' <summary>
        ''' Lists prescription templates. The medicines of a template are fetched separately through
        ''' template_medicine_list.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/prescription_template_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPrescriptionTemplateList(ByVal prescriptionTemplateListRequest As PrescriptionTemplateListRequest) As PrescriptionTemplateListResponse


        ''' <summary>
        ''' Returns the medicines for a template named in a TemplateMedicineListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/template_medicine_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetTemplateMedicineList(ByVal templateMedicineListRequest As TemplateMedicineListRequest) As TemplateMedicineListResponse

        ''' <summary>
        ''' Returns earlier medicines for the filter in a PreviousMedicineListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_medicine_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousMedicinesList(ByVal previousMedicineListRequest As PreviousMedicineListRequest) As PreviousMedicineListResponse

        ''' <summary>
        ''' Returns vitals ranges. The parameter name refers to vitals details, but its type is
        ''' VitalsRangeListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/vitals_range_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetVitalsRangeList(ByVal vitalsDetailListRequest As VitalsRangeListRequest) As VitalsRangeListResponse

        ''' <summary>
        ''' Reads recorded vitals for a VitalsListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/vitals_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetVitalsList(ByVal vitalsListRequest As VitalsListRequest) As VitalsListResponse

        ''' <summary>
        ''' Writes vitals from a VitalsAddListRequest and answers with a VitalsAddListResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/vitals_add_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddVitalsList(ByVal vitalsAddListRequest As VitalsAddListRequest) As VitalsAddListResponse

        ''' <summary>
        ''' Special care items lookup, one of four special care routes that each use their own
        ''' request and response types.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/special_care_item_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetSpecialCareItemList(ByVal specialCareItemListRequest As SpecialCareItemListRequest) As SpecialCareItemListResponse


        ''' <summary>
        ''' Lists special care templates for a SpecialCareTemplateListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/special_care_template_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetSpecialCareTemplateList(ByVal SpecialCareTemplateListRequest As SpecialCareTemplateListRequest) As SpecialCareTemplateListResponse

        ''' <summary>
        ''' Reads recorded special care entries for a SpecialCareListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/special_care_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetSpecialCareList(ByVal SpecialCareListRequest As SpecialCareListRequest) As SpecialCareListResponse

        ''' <summary>
        ''' Writes special care entries. The extra indentation inside the attribute does not matter,
        ''' because whitespace between attribute arguments is ignored.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
           UriTemplate:="/v1/inpatient/special_care_add_list",
           BodyStyle:=WebMessageBodyStyle.Bare,
           ResponseFormat:=WebMessageFormat.Json)>
        Function AddSpecialCareList(ByVal specialCareAddListRequest As SpecialCareAddListRequest) As SpecialCareAddListResponse

        ''' <summary>
        ''' Returns patient information for a PatientInfoListRequest, under the same JSON and Bare
        ''' settings as every other route despite the different indentation.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
       UriTemplate:="/v1/inpatient/patient_info",
       BodyStyle:=WebMessageBodyStyle.Bare,
       ResponseFormat:=WebMessageFormat.Json)>
        Function GetPatientInformationList(ByVal patientInfoListRequest As PatientInfoListRequest) As PatientInfoListResponse

        ''' <summary>
        ''' Outlet lookup from an OutletListRequest body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/outlet_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetOutletList(ByVal outletListRequest As OutletListRequest) As OutletListResponse

        ''' <summary>
        ''' Like GetHospitalList, this takes no parameter, so the POST body is not read and the
        ''' reply depends only on server state.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/pick_container_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPickContainerList() As PickContainerListResponse


        ''' <summary>
        ''' Lists earlier procedure requests. Their line details come from the separate details
        ''' route below.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_procedure_request_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousProcedureRequestList(ByVal previousProcedureListRequest As PreviousProcedureListRequest) As PreviousProcedureListResponse


        ''' <summary>
        ''' Returns the details of earlier procedure requests for the filter in a
        ''' PreviousProcedureDetailsListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_procedure_request_details_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousProcedureRequestDetailsList(ByVal previousProcedureDetailsListRequest As PreviousProcedureDetailsListRequest) As PreviousProcedureDetailsListResponse

        ''' <summary>
        ''' Submits procedure requests from a ProcedureAddListRequest and answers with a
        ''' ProcedureAddListResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/add_procedure_request",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddProcedureRequest(ByVal procedureAddListRequest As ProcedureAddListRequest) As ProcedureAddListResponse


        ''' <summary>
        ''' Medicine lookup for the nurse routes. It takes a NurseMedicineListRequest rather than
        ''' the MedicineListRequest used by medicine_list.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/nurse_medicine_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetNurseMedicineList(nurseMedicineListRequest As NurseMedicineListRequest) As NurseMedicineListResponse


        ''' <summary>
        ''' Generic lookup for the nurse routes, separate from generic_list.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/nurse_generic_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetNurseGenericList(ByVal nurseGenericListRequest As NurseGenericListRequest) As NurseGenericListResponse

        ''' <summary>
        ''' Lists earlier nurse medicine requests. Their line items come from the details route
        ''' below.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_nurse_medicine_request_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousNurseMedicineRequestList(ByVal previousNurseMedicineListRequest As PreviousNurseMedicineListRequest) As PreviousNurseMedicineListResponse


        ''' <summary>
        ''' Its PreviousNurseMedicineDetailsListResponse is also the reply type of
        ''' nurse_template_medicine_list, so editing that class affects both routes.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_nurse_medicine_request_details_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousNurseMedicineRequestDetailsList(ByVal previousNurseMedicineDetailsListRequest As PreviousNurseMedicineDetailsListRequest) As PreviousNurseMedicineDetailsListResponse

        ''' <summary>
        ''' Takes a NurseTemplateMedicineRequest but answers with the previous-request details
        ''' response type, so template medicines reach clients in the same shape as earlier request
        ''' lines.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/nurse_template_medicine_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetNurseTemplateMedicineList(nurseTemplateMedicineRequest As NurseTemplateMedicineRequest) As PreviousNurseMedicineDetailsListResponse

        ''' <summary>
        ''' Submits nurse medicine requests from a NurseMedicineAddListRequest and answers with a
        ''' NurseMedicineAddListResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/add_medicine_request",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddMedicineRequest(ByVal nurseMedicineAddListRequest As NurseMedicineAddListRequest) As NurseMedicineAddListResponse

        ''' <summary>
        ''' Visit type lookup used alongside the daily visit entry routes.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/visit_type_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetVisitTypeList(ByVal visitTypeListRequest As VisitTypeListRequest) As VisitTypeListResponse

        ''' <summary>
        ''' Lists earlier daily visit entries for a PreviousDailyVisitEntryListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_daily_visit_entry_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousDailyVisitEntryList(ByVal previousDailyVisitEntryListRequest As PreviousDailyVisitEntryListRequest) As PreviousDailyVisitEntryListResponse


        ''' <summary>
        ''' Takes a DailyVisitEntryAddListRequest but answers with DailyVisitEntryListResponse, a
        ''' type whose name lacks the Add part used in the request type.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/add_daily_visit_entry",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddDailyVisitEntry(ByVal dailyVisitEntryList As DailyVisitEntryAddListRequest) As DailyVisitEntryListResponse

        ''' <summary>
        ''' OperationContract without parentheses is the same attribute as with them, since VB
        ''' allows the empty argument list to be left out.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/cancel_daily_visit_entry",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function CancelDailyVisitEntry(ByVal cancelDailyVisitEntryRequest As CancelDailyVisitEntryRequest) As CancelDailyVisitEntryListResponse


        ''' <summary>
        ''' Lists procedures that involve multiple items or equipment, for a
        ''' MultipleOrEquipmentProcedureListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/multiple_or_equipment_procedure_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetMultipleOrEquipmentProcedureList(multipleOrEquipmentProcedureListRequest As MultipleOrEquipmentProcedureListRequest) As MultipleOrEquipmentProcedureListResponse

        ''' <summary>
        ''' Equipment lookup from an EquipmentListRequest body.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/equipment_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetEquipmentList(equipmentListRequest As EquipmentListRequest) As EquipmentListResponse


        ''' <summary>
        ''' Lists earlier service entries. Their details come from the route below.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_service_entry_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousServiceEntryList(previousServiceEntryListRequest As PreviousServiceEntryListRequest) As PreviousServiceEntryListResponse


        ''' <summary>
        ''' Returns the details of earlier service entries for the filter in a
        ''' PreviousServiceEntryDetailsListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/previous_service_entry_details_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetPreviousServiceEntryDetailsList(previousServiceEntryDetailsListRequest As PreviousServiceEntryDetailsListRequest) As PreviousServiceEntryDetailsListResponse


        ''' <summary>
        ''' Submits service entries from a ServiceEntryAddListRequest and answers with a
        ''' ServiceEntryAddListResponse.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/add_service_entry",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddServiceEntry(serviceEntryAddListRequest As ServiceEntryAddListRequest) As ServiceEntryAddListResponse

        ''' <summary>
        ''' Tax head lookup, the first of the tax routes.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/tax_head_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetTaxHeadList(taxHeadListRequest As TaxHeadListRequest) As TaxHeadListResponse


        ''' <summary>
        ''' Returns tax details for a doctor named in a DoctorTaxDetailsRequest. The method name and
        ''' the route name differ, but only the UriTemplate is visible to clients.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/doctor_tax_details_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetTaxDetailsForDoctor(doctorTaxDetailsRequest As DoctorTaxDetailsRequest) As DoctorTaxDetailsListResponse


        ''' <summary>
        ''' Returns tax calculation results for the values in a TaxCalculationRequest. The server
        ''' works out the figures, so the client receives computed values rather than formulas.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/tax_calc",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetTaxCalculationDetails(taxCalculationRequest As TaxCalculationRequest) As TaxCalculationListResponse


        ''' <summary>
        ''' Lists discount authority categories for a DiscountAuthorityCategoryListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/discount_authority_category_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetDiscountAuthorityCategoryList(discountAuthorityCategoryListRequest As DiscountAuthorityCategoryListRequest) As DiscountAuthorityCategoryListResponse

        ''' <summary>
        ''' Menu list under the inpatient routes, separate from appmenu under the home routes.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/menu_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetMenuList(menuListRequest As MenuListRequest) As MenuListResponse

        ''' <summary>
        ''' Although it is declared after the inpatient routes, this one sits under the home path
        ''' segment, as do appointment_list and doctor_info.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/outpatient_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetOutPatientList(outPatientListRequest As OutPatientListRequest) As OutPatientListResponse

        ''' <summary>
        ''' Lists outpatient appointments for an OPAppointmentListRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/appointment_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetOPAppointmentList(opAppointmentListRequest As OPAppointmentListRequest) As OPAppointmentListResponse

        ''' <summary>
        ''' Returns details for one doctor from a DoctorInfoRequest.
        ''' </summary>
        <OperationContract()>
        <WebInvoke(
            UriTemplate:="/v1/home/doctor_info",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetDoctorDetails(doctorInfoRequest As DoctorInfoRequest) As DoctorInfoResponse

        ''' <summary>
        ''' Records a discharge summary approval. The parameter name refers to special care, but its
        ''' type is DischargeSummaryApprovalRequest.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/discharge_summary_approval",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function AddDischargeSummaryApproval(specialCareAddListRequest As DischargeSummaryApprovalRequest) As DischargeSummaryApprovalResponse

        ''' <summary>
        ''' The body type is DischargeRequestList, used as the request, and the reply is
        ''' DischargeRequestListResponse.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/discharge_request_list",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetDischargeRequestList(dischargeRequestList As DischargeRequestList) As DischargeRequestListResponse


        ''' <summary>
        ''' Returns lab results as an EMRLabResultResponse. The web variant below uses different
        ''' request and response types.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/EMRLabResult",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetEMRLabResult(eMRLabResult As EMRLabResult) As EMRLabResultResponse


        ''' <summary>
        ''' Web variant of the lab result route, with its own EMRWebLabResult input and
        ''' EMRLabResultWebResponse output.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/EMRLabResultWeb",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetEMRLabResultWeb(eMRWebLabResult As EMRWebLabResult) As EMRLabResultWebResponse


        ''' <summary>
        ''' The route uses mixed-case path segments, unlike the underscore style of most routes.
        ''' Clients must match the template as written here.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/deptDoctorlist",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function GetDeptDoctorList(deptDoctorList As DeptDoctorList) As DeptDoctorListResponse

        ''' <summary>
        ''' Cancels a discharge summary approval. It is paired with discharge_summary_approval, but
        ''' uses CancelResultRequest and CancelResultResponse.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/discharge_summary_Cancel",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function CancelDischargeSummaryApproval(CancelResultRequest As CancelResultRequest) As CancelResultResponse

        ''' <summary>
        ''' Lists EMR files. The input type is EMRFilelistResquest, spelled as written, even though
        ''' the parameter is named like the cancel request.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/EMRFilelist",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function EMRFilelist(CancelResultRequest As EMRFilelistResquest) As EMRFilelistResponse

        ''' <summary>
        ''' Reference request type lookup, the first of the reference routes along with
        ''' previousReferenceList, saveReferenceRequest and ReferenceCancel.
        ''' </summary>
        <OperationContract>
        <WebInvoke(
            UriTemplate:="/v1/inpatient/referenceRequestTypeList",
            BodyStyle:=WebMessageBodyStyle.Bare,
            ResponseFormat:=WebMessageFormat.Json)>
        Function referenceRequestTypeList(referenceRequest As referenceRequestTypeListRequest) As referenceRequestTypeListResponse

        ''' <summary>
        ''' Returns the medication sheet for a MedicationSheetRequest. Unlike most routes, the path
        ''' includes the method name itself.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/GetMedicationSheetList",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function GetMedicationSheetList(MedicationSheetRequest As MedicationSheetRequest) As MedicationSheetResponse

        ''' <summary>
        ''' Lists earlier references for a previousReferenceListRequest.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/previousReferenceList",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function previousReferenceList(previousrefRequest As previousReferenceListRequest) As previousReferenceListResponse

        ''' <summary>
        ''' Saves a reference request. The method, the parameter type and the route all share the
        ''' same base name.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/saveReferenceRequest",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function saveReferenceRequest(saveReferenceRequests As saveReferenceRequest) As saveReferenceResponse

        ''' <summary>
        ''' Cancels a reference from a referenceCancelRequest and answers with a
        ''' referenceCancelResponse.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/ReferenceCancel",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function ReferenceCancel(referenceCancelRequest As referenceCancelRequest) As referenceCancelResponse

        ''' <summary>
        ''' Customer lookup from a customerListRequest body.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/customerList",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function customerList(customerListRequest As customerListRequest) As customerListResponse

        ''' <summary>
        ''' Checks a signature from a validateSignRequest and answers with a validateSignResponse.
        ''' This is the last route in the contract.
        ''' </summary>
        <OperationContract>
            <WebInvoke(
                UriTemplate:="/v1/inpatient/validateSign",
                BodyStyle:=WebMessageBodyStyle.Bare,
                ResponseFormat:=WebMessageFormat.Json)>
        Function ValidateSign(validateSignRequest As validateSignRequest) As validateSignResponse


    End Interface
End Namespace
