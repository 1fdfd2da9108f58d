' Loads the text for each language from a native library named after the selected language, hands
' out UI strings by numeric ID, and picks a printer code page and display font for that language.
' gidLngg selects the language. lng_Init, lng_Init_Updater or lng_ChangeLanguage turn it into a
' library path and load it through LoadLanguage, which stores the handle in hLng. lng_Gets then
' reads strings from that handle with LoadString, using IDS values as resource IDs, and returns
' marked enum names when a string or the library is absent. lng_SetFont installs a font file for
' Korean or Chinese and broadcasts WM_FONTCHANGE through app_SendMessageFONTCHANGE. All native
' calls go to coredll.dll, the Windows CE core library.
Imports System
Imports System.runtime.InteropServices
Imports System.Text
Imports System.IO

''' <summary>
''' Module members are shared by the whole process. hLng, gidLngg and gstrFontUsed are single global
''' slots, so loading a new language replaces the one handle that every lng_Gets call reads.
''' </summary>
Module modLingue

    ''' <summary>
    ''' The member names double as library file names. The load routines build app.strPath &amp;
    ''' name &amp; ".dll", so LNGG.DE becomes app.strPath &amp; "DE.dll". Renaming a member changes
    ''' the file searched for. Values run from IT = 0 upward in declaration order.
    ''' </summary>
    Enum LNGG
        IT = 0          'Ita
        EN              'Uk
        DE              'Ger
        FR              'Fra
        ES              'Spa
        PR              'Prt
        NL              'Dut
        ''' <summary>
        ''' In lng_Init, CZ, SL, CR, HU, PL and RO share one printer code page, BG and RU share
        ''' another, and TK and GR each have their own.
        ''' </summary>
        CZ
        SL
        CR
        GR
        HU
        PL
        SW
        FI
        NO
        DA
        TK
        BG
        RU
        RO
        ''' <summary>
        ''' CN and KO are the only members for which lng_SetFont adds a font file. Every other
        ''' language keeps Arial.
        ''' </summary>
        CN
        JP
        KO
        ''' <summary>
        ''' US and CA are separate members from EN and FR. They look for their own US.dll and
        ''' CA.dll, and they fall to the default code page 16 in lng_Init.
        ''' </summary>
        US
        CA
        EU
        ''' <summary>
        ''' ARA is the only three-letter member, so its library is looked up as ARA.dll.
        ''' </summary>
        ARA
        VI
        ''' <summary>
        ''' Sentinel after the real languages. By the implicit numbering it equals 29, the number of
        ''' members declared before it.
        ''' </summary>
        last
    End Enum
    ''' <summary>
    ''' Each value is passed as a resource ID to LoadString in lng_Gets, so it must match the ID of
    ''' the same text in every language library. Values are implicit. Inserting or removing a member
    ''' anywhere shifts every later value by one and misaligns all existing libraries, so new
    ''' entries go just before IDS_last.
    ''' </summary>
    Public Enum IDS
        ''' <summary>
        ''' Base of the numbering. VERSIONE_MAJ_MIN gets 101, Ok 102 and Esc 103, and each following
        ''' member is one higher.
        ''' </summary>
        IDS_first = 100
        VERSIONE_MAJ_MIN
        Ok
        Esc
        Italiano
        Croato
        Tedesco
        Inglese
        Spagnolo
        Francese
        Greco
        Ungherese
        Olandese
        Polacco
        linguaPR
        Russo
        Yugoslavo
        Selezione_lingue
        Impostata
        Impostazione_data_ora
        Data
        Ora
        Dati_errati
        Anagrafica
        Garage
        Indirizzo
        Citta
        Tel_Fax
        Web
        Valori_memorizzati
        Numero_di_serie
        Test_filtri
        Verifica_Pressioni_in_corso
        Autopulizia
        Recupero_in_corso
        Pulizia
        Errore_Bombola_Piena
        Errore_Alta_Pressione
        Pressione_di_recupero_bassa
        Controllare_le_connessioni
        Recuperare_ugualmente
        Recupero_annullato
        Recupero_completato
        Refrigerante
        Impostazioni
        Olio
        Funzioni
        DB_Standard
        DB_personale
        Data_Ora
        Metrica
        Luminosita
        Dati_garage
        N_di_serie
        DB_Europa
        DB_Australia
        DB_Truck
        Seleziona_modello
        Inserisci_modello
        Elimina_modello
        Test_pressioni
        Diagnosi
        Carica_bombola
        Riciclo
        Report
        Aggiorna_DB
        Filtro
        Tarature
        Uscite
        Ingressi
        Scarico_olio
        Lingua_non_disponibile
        Item_non_disponibile
        Attesa_spurgo_aria
        Iniezione_olio
        Controllo_pressione
        Iniezione_tracciante
        Carica_in_corso
        Spurgo_aria
        Compensazione_tubi
        Equalizzazione_tubi
        Pulizia_tubi
        Errore_pulizia_aria
        Errore_carica_lenta
        Refrigerante_insuff
        Controllo_olio_boccetto
        Start_per_continuare
        Pressione_troppo_alta
        Controllo_tracciante_boccetto
        Tracciante
        Scollegare_tubi_HP
        Scollegare_tubi_LP
        Scollegare_tubi_HP_LP
        LP_selezionato
        Tracciante_non_abilitato
        Necessari
        Carica_annullata
        Programma
        Utente
        Carica_completata
        Attesa_pulizia_filtro
        Peso
        Sostituire_filtro
        Procedura_annullata
        Procedura_completata
        Errore_scarico_olio_2
        Scarico_fallito
        Scarico_completato
        Riempimento_bombola_in_corso
        Caricato
        Attendere_pulizia
        Sorgente_serbatoio_vuoto
        Carica_troppo_alta

        ''' <summary>
        ''' max is an ordinary text ID like its neighbours, not a bound. Counting on from 101 it
        ''' takes 213, and the blank line above it does not consume a value.
        ''' </summary>
        max  'Max Label
        Il_valore_non_e_corretto
        Taratura_annullata
        Taratura_completata
        Controllo_olio
        Cambio_olio
        Rimanente
        sec_DOT
        Pulizia_unita
        Scarico_olio_usato
        Scaricare_con_OK_e_ESC
        Controllo_pressioni
        Tempo_di_vuoto
        Inserire_il_tempo_di_vuoto

        ''' <summary>
        ''' min is likewise an ordinary text ID, 227 by the same count. The comment line under it
        ''' takes no value, so Vuoto follows at 228.
        ''' </summary>
        min
        'min Label
        Vuoto
        Pausa_Vuoto
        OK_per_Continuare_ESC_per_uscire
        Test_tenuta
        Vuoto_cancellata
        Olio_fuori_limite
        ore
        Sostituire
        Scarico_vecchio_olio
        Aggiungere
        di_olio
        Controllare_collegamenti
        Test_tenuta_fallito
        Vuoto_annullato
        Vuoto_completato
        Tempo_Vuoto
        Modello_Selezionato
        ON_
        OFF
        Setup_valori
        Setup_applicazione
        No
        Si
        non_disponibile
        Errore
        Password
        Logo
        Attesa_Recupero
        Esito_recupero
        Esito_carica
        Esito_vuoto
        Esito_Automatico
        Olio_scaricato
        Olio_caricato
        Tipo_di_vuoto
        Esporta_dati
        Cancella_dati
        Stampa_dati
        Visualizza_dati
        Reports
        Nessun_report_disponibile
        Nessun_supporto_disponibile
        Nessun_aggiornamento
        Eliminare_reports
        Esportare_reports
        Reports_eliminati
        Stampare_reports
        Attendere
        righe
        Controllare_carta
        Operazione_fallita
        Nessun_DB_presente
        Aggiornare_Db
        Dati_stazione
        Stampa
        Tempo_pompa
        Data_calibrazione
        Bombola
        Cambio_filtro
        Reset_Olio_Filtro
        Tempo_di_vita_filtro
        Tempo_di_vita_olio
        Cliente
        Marca
        Modello
        Targa
        Km
        Collegare_i_tubi_di_servizio_alla_vettura_ed_aprire_i_rispettivi_rubunetti
        Accendere_il_sistema_ac_della_vettura_ed_eseguire_il_test_delle_pressioni
        Al_termine_del_test_chiudere_il_rubinetto_del_tubo_di_servizio_di_alta_pressione_e_premere_ok_per_proseguire
        Svuotamento_tubi_in_corso
        Attendere_prego
        Bombola_vuota
        Premere_ESC
        Tel
        Fax
        E_Mail
        Temp_ambiente
        Temp_ventola
        HP
        LP
        Bar
        Selezionare_veicolo
        Cancellare_dati_veicolo
        Test_elio
        Premere_OK_per_aprire_le_elettrovalvole
        Premere_ok_per_accendere_il_compressore
        Esito_Leak_Test
        Positivo
        Negativo
        Flushing
        Flushing_Annullato
        Flushing_Completato
        Flushing_non_necessario
        Abilitazioni
        Reports_disabilitati
        recuperato
        kg
        gr
        ml
        Gradi_C
        lb
        oz
        Gradi_F
        Quantita_max_recuperabile
        Collegare_i_tubi_alla_bombola_e_inserire_il_valore_da_recuperare
        Filtrato
        Cambio_filtro_necessario
        Cambiare_il_filtro
        Eseguire_un_recupero
        Leak_Test_Fallito
        Dati_fuori_range
        Procedura_automatica
        Test_uscite
        Test_ingressi
        Scarico_Olio_Manuale
        Per_depressurizzare_il_separatore_olio_premere_il_tasto_ok
        Controlla_olio
        Premere_OK_per_continuare
        Premere_ESC_per_terminare
        Note
        Dato_eliminato
        Dati_non_disponibili
        Dati_totali
        Dati_veicolo
        Gas
        Olio_nuovo
        Olio_usato
        Unita_di_misura
        Dati_officina
        Selezionare_lingua
        Impostare_data_e_ora
        Selezionare_unita_di_misura
        Recuperati
        Caricati
        Dati_parziali
        Riempimento_bombola
        Autozero_bilance
        Gestione_report
        Taratura_bombola
        Taratura_in_oil
        Taratura_out_oil
        Taratura_tracciante
        Premere_Ok_per_stampare
        Quantita_da_recuperare
        Test_pressioni_in_corso
        Collegare_tubo_LP
        Accendere_l_impianto_AC_al_massimo
        Spegnere_l_impianto_AC
        non_eseguito
        Olio_extra
        Carica
        tempo
        Db
        Taratura_bilancia_bombola
        Appoggiare_il_primo_peso_di_riferimento_ed_inserire_il_valore
        Appoggiare_il_secondo_peso_di_riferimento_ed_inserire_il_valore
        Inserire_il_valore
        Procedura_vuoto
        Esterna
        Dati_di_servizio
        Taratura_bilancia_in_oil
        Taratura_bilancia_out_oil
        Taratura_bilancia_tracciante
        Premere_OK_per_confermare
        Taratura
        T1_ext
        T3_Bombola
        Inserire_sonda_temperatura_di_riferimento
        Rif
        Reale
        Tempo_vita_compressore
        Tempo_vita_pompa
        Officina
        DB_Europeo
        Togliere_dalla_pompa_l_olio_usato_al_termine_aggiungere_circa
        di_olio_nuovo
        Aggiungere_olio_nella_pompa_fino_al_livello_corretto
        Tempo_vita_filtro_COLON
        Rimuovere_le_bottiglie_in_oil_tracciante_ed_out_oil
        Inserire_quantita_di_gas_da_recuperare
        Riempimento_bombola_completato
        Impianto_scarico
        Test_tenuta_in_corso
        Scollegare_tubo_HP
        Scollegare_tubo_LP
        Valore_minimo
        minuti
        Esito_flushing
        Down_Up_COLON
        Left_Right_COLON
        Prima_di_procedere_leggere_il_manuale_d_uso_del_flushing_attentamente
        Svuotare_la_bottiglia_di_scarico_olio
        Collegare_il_tubo_HP_ed_il_flushing_al_sistema_AC_e_il_tubo_LP_al_filtro_del_flushing
        Impianto_pieno
        Effettuare_recupero
        Procedere_con_il_recupero_ora
        Vuoto_in_corso
        Collaudo_finale
        Test_vuoto
        Test_circuito
        Test_carica
        Test_recupero
        Premere_OK_per_aprire_valvole
        Premere_ESC_per_chiudere_valvole
        Ceco
        Sloveno
        Svedese
        Finlandese
        Norvegese
        Danese
        Turco
        Bulgaro
        Romeno
        Numero_seriale_filtro
        Numero_seriale_non_completo
        Visualizza_versioni
        Change_vacuum_oil
        Refrigerant_managment
        Adjust_tank_fill
        Calibration_check
        Set_beeper
        Service_vacuum
        Service_leak_test
        Keypad_test
        Install_routine
        Board_test
        Board_reset
        Maintenance_count
        Display_pressures
        Air_purge_info
        Set_tank_tare
        Set_UL
        Prepare_to_ship
        Display_acc_pressure
        Display_drain_scale_oil
        Production_test
        Display_injection_scale
        Display_test
        Transducer_test
        HP_test
        Vent_unit
        All_production_test
        Market_target
        USA
        EMEA
        Pulizia_Servizio_Installazione
        Pressione_troppo_alta_per_pompa_vuoto
        Pressione_bombola_bassa
        Pressione_bombola_alta
        Pressione_separatore_bassa
        Pressione_separatore_alta
        Pressione_LP_bassa
        Pressione_LP_alta
        Versioni
        OS
        Applicazione
        Libreria
        Pressione_Bombola
        Pressione_Aria
        Impostazione_Ship_Mode
        Bloccare_la_macchina_QUESTION
        Errore_di_checksum
        Necessaria_calibrazione
        Controllo_sensori
        Riavviare_l_unita
        RRR
        Database
        Aggiornamento
        Istantanea
        Recupero
        Automatica
        Service
        Produzione
        Inserire_password
        Manutenzione_contatori
        Valore_reimpostato
        Gestione_refrigerante
        Resettare_la_scheda_QUESTION
        Taratura_T_Ext
        Taratura_T_Bombola
        VIN
        Esporta_Reports
        Cancella_Reports
        Stampa_Reports
        Vedi_Reports
        Dati_gia_presenti
        Aggiorna_applicazione
        Aggiornare_l_applicazione_QUESTION
        Premere_OK_per_eseguire_il_test
        Brand
        Errore_Serial_Number
        Visualizzazione_Separatore
        Pressione_Separatore
        Test_Board
        Valore_livello_bombola
        Display_cells
        Pressione_LP
        Pressione_HP
        Retroilluminazione
        Errato
        Settagio_tara_bombola_refrigerante
        Tara
        Modalita_automatica
        Controllare_che_non_ci_sia_refrigerante_nella_bombola
        Taratura_DIGITAL_POT_UL
        Valore_UL
        punti
        Funzioni_Digital_POT_non_presenti_EXCLAMATION
        Superato_limite_massimo_UL_EXCLAMATION
        Salvare_il_valore_del_UL_QUESTION
        Pausa_Carica
        Pausa_Recupero
        Pre_Vuoto_Leak_Test
        Pre_Vuoto_Leak_Test_in_corso_DOT
        Pre_Carica_Leak_Test
        Vent_unit_in_progress_ELLIPSIS
        Inizio_procedura
        HP_Pressure_Test
        HP_Test_Vent_Unit
        HP_Test_Pressurizing_unit
        HP_Pressure_Test_switch_open
        Errore_di_calibrazione
        Calibrazione_rifiutata
        Appoggiare_il_peso_di_riferimento_sulla_bilancia
        Pressurizzazione_ELLIPSIS
        Errore_settaggio_rele
        Istruzioni_video
        Errore_Air_Flow
        Scale_Error
        Olio_Tracciante_Manuale
        SAE
        Celle_di_carico
        Separatore
        Firma
        Seleziona_tipo_stampa
        FLUSH
        RECOVER_CHARGE
        Ciclo
        ALL_VALUES_FOR
        REFERENCE_ONLY
        Nessuna_stampa_disponibile
        RPM
        Iniezione_olio_manuale
        Premere_MENU_per_aprire_e_chiudere
        Iniezione_tracciante_manuale
        Cinese
        Giapponese
        Koreano
        Taratura_POE
        ADC_Error
        Passed
        Failed
        Cella_Tracciante
        Cella_OilIn2
        Evacuate_Unit
        Apply_Low_Pressure
        Apply_High_Pressure
        ACC_Pressure_Error
        LS_Pressure_Error
        Tank_Pressure_Error
        Pausa_Test_Elio
        Hose_Flush
        Flushing_Hoses
        Pausa_Hose_Flush
        No_refrigerant_flow
        Taratura_RPM
        Charging_a_hybrid_system_that_uses_POE_oil
        Vacuum_decay_test_failed
        Test_fallito
        Pressure_decay_test_failed
        Debug_Mode_Procedure
        Air_purge_enable
        Air_Flow_Calibration
        Air_Flow_Calibration_error
        Air_Flow_Calibration_completed
        Calibration_in_progress_DOT
        OK_per_Ritentare_ESC_per_uscire
        Canadese
        Connect_source_tank_to_fill_hose
        Premere_OK_per_terminare
        TUV_Power_On_Leak_Test
        TUV_Power_On_Leak_Test_in_corso
        Pausa_TUV
        PreCharge_Pressure_Decay
        VDA_mode
        TUV_Flag
        Turn_unit_off_remove_shroud_and_replace_filter
        TUV_Filter_Leak_check
        TUV_Filter_Leak_check_in_corso
        Pressurizing_unit_for_system_leak_test
        Filter_Leak_Test_Failed
        Gas_Analyser
        No_transmit
        System_OK
        Request_Calibration
        In_Tank_Purge_Mode
        Replace_Filter
        Reset_the_filter_counter
        Calibration_OK
        Analysis_in_progress_DOT
        Conditioning_internal_tank_for_charge
        Check_system_for_leak
        Connect_low_side_hose_to_source_tank
        Fill_Amount
        Gas_Identify
        purity_accettable
        Identifier_error
        Purity_test_failed
        Recover_contaminated_refrigerant_from_system_and_hoses
        System_under_pressure
        Must_have_min_COLON
        Gas_Analyser_esterno
        Errore_connessione
        Errore_comunicazione_Analysis_Gas
        Warm_Up_ELLIPSIS
        Insufficient_pressure_for_tank_fill
        Exit_Air_Purge_Recovery
        Possible_clogged_flush_filter
        Replace_flush_filter
        Filter_weight
        Filter_must_be_replaced
        Filter_will_expire_with
        more_refrigerant
        OK_to_change_ESC_to_ignore
        OK_to_change_ESC_to_exit
        Calibrate_Oil_Inject_1
        Calibrate_Oil_Inject_2
        Calibrate_UV_Dye_Inject
        Calibrate_Out_Oil
        Vacuum_sensor_present
        Analyzer_error_1
        unstable_output
        high_output
        Air_calibration_low
        Check_ventilation
        Identifier_out_of_temperature_range
        Pressure_Decay_Leak_Check
        Clearing_pressure_for_leak_test
        LP_assoluta
        Temperature_too_low_for_leak_test
        Pressure_rise_test
        VDA_Charge_Test
        VDA_Charge_Test_only_EXCLAMATION
        Function_not_available
        Do_not_charge_vehicle_in_this_mode_EXCLAMATION
        VDA_Test_Bottle
        Was_a_leak_found
        Is_there_an_auxiliary_evaporator_QUESTION
        Repair_leak_and_repeat
        The_rear_evaporator_by_inserting_the_probe_of_the_J2913_leak_detector_set_at_14_grams_year_into_the_rear_outlet
        Was_auxiliary_evaporator_leak_test_performed_QUESTION
        If_the_detector_alarms_a_leak_is_indicated_and_must_be_repaired
        Was_this_test_performed_QUESTION
        Connect_full_tank
        Product_Activ_Key
        Activation_Code
        Product_Activation
        This_product_must_be_activated_within
        days_remaining
        Activate_product_now
        OK_Activate_now_ESC_to_quit
        Exiting_Product_Activation
        Reminder_This_product_must_be_activated_in_
        Activation_Process
        Manual_activation_use_your_web_browser_to_manually_register_this_product
        Visit_the_activation_URL
        Record_the_following_product_activation_key
        You_will_need_enter_this_key_as_part_of_the_activation_process
        Congratulations
        Please_file_your_Registration_Code_in_a_safe_place_in_case_it_is_needed_a_later_date
        Entry_Code_ERROR
        Please_contact_Technical_Service_for_assistance
        Registration_Code_Invalid
        Please_reenter_your_registration_code
        Activate_product_now_again
        ESC_to_quit
        Factory_Setting
        No_Factory_setting
        Reset_INI_Files_with_Factory_Setting
        Factory_Setting_impostati
        Test_recupero_completato
        Make_sure_ID_hose_connected
        Test_vuoto_completed
        Test_carica_completato
        Test_Drain_Oil
        Pressurizing_Separator
        Venting_Separator
        Test_Drain_Oil_completed
        Output_Step_Test
        Output_Step_Test_completed
        Wrong_test_number
        Serial_Number
        Identifier_solenoid
        XXX_XXX_XXXXXX_o_visit_URL
        HP_pressure_test_completato
        Test_elio_completato
        Umidita
        Vacuum_transducer
        Press
        key
        on_KeyPad
        HP_transducer
        Set_production_date_time
        Production_Keypad_test
        Data_Ora_Prod
        VDA_Pressure_Test
        Press_OK_to_open_to_begin
        Press_OK_to_vent
        OK_to_repeat_test
        OK_per_retry
        Oil_Inject_Test
        Verify_all_inject_gauges_are_at
        Verify_Oil_Inject_2_in_vacuum
        Verify_Dye_Inject_in_vacuum
        Recovery_error
        Production_test_2
        Production_test_3
        Add_UL_Calibration_Weight
        Legal
        Values_shown
        for_reference_only
        not_legal_for_trade
        Verify_Refrigerant_Identifier_correct_working
        Refrigerant_Identifier_not_working_correctly
        Please_contact_equipment_manufacturer_service
        Press_OK_when_manual_recover_is_finished
        Refrigerant_Identifier_is_ok
        Repeating_Gas_Identify_ELLIPSIS
        Disconnect_AC_service_station
        Drain_service_hoses
        Press_OK_when_operation_is_completed
        Disconnect_analyzer
        Press_ok_to_continue
        Close_tank_valve
        Disconnect_LP_hose
        Last_Gas_Identify_ELLIPSIS
        Refrigerant_Ok
        Refrigerant_Not_Ok
        Press_ESC_to_Skip
        Identifier_Tested
        Identifier_Not_Tested
        Vehicle_Refrigerant_Ok
        Vehicle_Refrigerant_Not_Ok
        Refrigerant_tested_three_times
        Filling_Refrigerant_Ok
        Filling_Refrigerant_Not_Ok
        Vehicle_Refrigerant_prn
        Not_Ok_prn
        Refrigerant_tested_prn
        three_times_prn
        Filling_Refrigerant_prn
        Refrigerant_in_tank
        Refrigerant_in_hoses_Not_Ok
        Pausa_Hose_Clear
        Refrigerant_in_hoses_prn
        Not_enough_refrigerant
        Refrigerant_recovered
        Refrigerant_filtered
        Refrigerant_charged
        Refrigerant_replenished
        Attention
        Refrigerant_contaminated
        Time_setup
        Gas_recovered
        HP_side
        LP_side
        LP_HP_side
        Not_enough_oil
        Not_enough_dye
        Max_Chargeable_Quantity_COLON
        Compressor_Run_Time
        Vacuum_Run_Time
        Vacuum_Oil_Time
        Configurations
        Air_Flow_enable
        Pressure_rise_test_enable
        Internal_Refrigerant_Identifier
        External_Refrigerant_Identifier
        Aggiornamento_disponibile_COLON
        Aggiornare
        presente
        digitare_codice
        Codice_non_valido
        Codice_valido
        Database_non_valido
        Personal_Code
        Versione_abilitata
        Db_PRN
        Place_third_sample_weight
        Enter_the_corresponding_value
        Pause_HP_Test
        UL_sample_weight_is
        Wrong_UL_sample_weight_EXCLAMATION
        Self_Check
        High_Voltage_Test
        Turn_the_unit_off
        and_connect_it
        to_the_testing_machine
        Test_result_is
        Press_OK_if_passed
        Press_ESC_if_failed
        Reset_production_process
        Press_ESC_to_cancel
        Production_tests_are_incompleted
        Start_production_test
        Resume_production_test
        Production_session_Will_be_restarted
        Production_test_results_prn
        Set_serial_number_prn
        Set_date_and_time_prn
        Keypad_test_prn
        Airflow_calibration_prn
        Tank_calibration_prn
        Set_UL_prn
        Oil_inject_1_calibration_prn
        Oil_inject_2_calibration_prn
        Dye_inject_calibration_prn
        Oil_drain_calibration_prn
        Loadcells_verification_prn
        Set_tank_tare_prn
        Output_step_test_prn
        VDA_pressure_test_prn
        Helium_test_prn
        Pressures_verification_prn
        HP_test_prn
        Recovery_test_prn
        Oil_drain_test_prn
        Air_purge_test_prn
        Vacuum_test_prn
        Oil_inject_test_prn
        Charge_test_prn
        Vent_unit_prn
        High_voltage_test_prn
        not_programmed_prn
        not_performed_prn
        Skipped_prn
        failed_prn
        passed_prn
        Pause_VDA_pressure_test
        Unit_circulation
        Remove_UL_Calibration_Weight
        Set_refrigerant_type
        Refrigerant_set
        Press_OK_to_confirm
        printed_report_validity
        Press_ESC_to_reprint
        Press_OK_to_use_Barcode_reader
        Press_ESC_otherwise
        Press_OK_to_Replace_Press_ESC_to_Abort
        Press_ESC_to_Quit
        Tank_pressure_is_too_high
        Date_format_MM_DD_YYYY
        Insert_Leak_Test_time
        Vacuum_Leak_Test_OK
        System_can_be_filled
        Vacuum_Leak_Test_Failed
        Check_for_system_leaks
        Refers_to_user_manual_for_troubleshooting
        Check_if_vacuum_pump_works_properly
        First_Vacuum_Leak_Test_in_progress
        Second_Vacuum_Leak_Test_in_progress
        Third_Vacuum_Leak_Test_in_progress
        Vacuum_pump_oil_change_raccomanded
        Press_OK_to_change_Press_ESC_to_Skip
        Selection_indicating_hoses_to_be_connected_to_the_vehicle
        Charge_through_HP_only
        Charge_through_hoses_selected
        Unit_Conversion
        Conversion_procedure
        Convert_unit
        Once_completed_the_process_can_not_be_reversed
        Clearing_unit
        Process_will_continue_once_refrigerant_has_been_removed
        Process_will_continue_once_unit_is_cleared
        Power_unit_off
        Place_cap_on_contamination_port
        Fill_Pump_to_center_of_Sight_Glass
        Replace_oil_fill_cap
        Pausa
        HP_storage_port
        LP_storage_port
        Connect_HP_service_hoses_to
        Restart_Conversion_Procedure
        OK_to_restart_ESC_to_exit
        Test_Fill
        Insert_Activation_Card_in_the_SD_Card_slot
        Remove_Activation_Card_from_the_SD_Card_slot
        Now_the_SD_Card_is_free_to_use
        Activation_Card_Error
        undeterminated_error
        no_error
        generic_error
        wrong_sequence
        card_inserted
        card_extracted
        wrong_card
        Activation_Card_is_correct_and_ready
        LP_storage_port_cnvtool
        Connect_both_service_hoses_cnvtool_to_storage_ports_cnvtool_and_open_valve
        Ethernet_Configuration
        Ip_Address
        Subnet_Mask
        Default_Gateway
        DHCP
        Static_IP
        DHCP_set_correctly
        Static_IP_set_correctly
        Name
        Surname
        Id
        New_operator
        Select_operator
        Value_non_valid
        Press_OK_to_delete_item
        Charge_Oil_low
        Dye_Oil_low
        Drained_Oil_low
        Unit_Operator
        Disconnect_2nd_recovery_unit_and_connect_LP_and_HP_Hoses_to_storage_ports_and_open_both_coupler_valves
        punct_ELLIPSIS
        hh_mm
        mBar
        in_progress
        Ok_Si_Esc_No
        Ok_Print
        Ok_ON
        Ok_OFF
        Esc_No_Ok_Si
        Dati_errati_keypad_picture_not_found
        Lingua_impostata
        Numero_di_serie_Errato
        Pulizia_DOT
        Recuperare_ugualmente_QUESTION
        Olio_COLON
        Olio_COMMA
        Olio_1_o_Olio_2
        Data_Ora_impostata
        Scarico_olio_ELLIPSIS
        Iniezione_tracciante_DOT
        Iniezione_tracciante_ELLIPSIS
        Carica_in_corso_ELLIPSIS
        Pulizia_tubi_DOT
        Riprovare_QUESTION
        Refrigerante_insuff_EXCLAMATION
        Pressione_troppo_alta_for_inject_test
        Pressione_troppo_alta_per_inserire_tracciante_COLON
        Pressione_troppo_alta_per_inserire_olio_COLON
        Tracciante_COLON
        Sostituire_filtro_QUESTION
        Sostituire_filtro_EXCLAMATION
        Controllo_pressioni_ELLIPSIS
        Test_tenuta_Passed
        Test_tenuta_QUESTION
        Vuoto_cancellata_EXCLAMATION
        Sostituire_QUESTION
        Controllare_collegamenti_DOT
        Logo_impostato
        Eliminare_reports_QUESTION
        Esportare_reports_QUESTION
        Stampare_reports_QUESTION
        Attendere_ELLIPSIS
        Aggiornare_Db_QUESTION
        HP_o_HP_e_LP
        HP_o_LP_o_HP_e_LP
        Cancellare_dati_veicolo_QUESTION
        Cambiare_il_filtro_QUESTION
        Sostituire_l_olio_QUESTION
        Test_pressioni_in_corso_ELLIPSIS
        Service_vacuum_ELLIPSIS
        Pressione_troppo_alta_EXCLAMATION
        Pressione_bombola_alta_for_leak_test
        Impostazione_Ship_Mode_QUESTION
        Abilitare_il_Beep_QUESTION
        Disabilitare_il_Beep_QUESTION
        Valore_livello_bombola_OK
        Modalita_automatica_QUESTION
        Modalita_automatica_EXCLAMATION
        Pre_Vuoto_Leak_Test_in_corso_ELLIPSIS
        Iniezione_tracciante_manuale_ELLISPSIS
        Connect_both_service_hoses_and_open_both_coupler_valves
        Connect_both_service_hoses_to_storage_ports_and_open_both_coupler_valves
        Connect_both_service_hoses_to_vehicle_and_open_both_coupler_valves
        Flushing_Hoses_OK
        Calibration_in_progress_ELLIPSIS
        Turn_unit_off_remove_shroud_and_inspect_filter_connection
        Turn_unit_off_remove_shroud_and_search_for_leaks_with_an_electronic_leak_detector
        Turn_unit_off_remove_shroud_Sostituire_Identifier_filter_and_identifier_sample_hose_assembly
        check_system_for_leak_with_an_electronic_leak_detector
        Connect_low_side_hose_to_R134a_source_tank
        Gas_Identify_ELLIPSIS
        It_must_be_covered_before_flush_can_be_confirmed
        Connect_Identifier_test_hose_to_low_side_port_on_AC_System
        Close_valve_on_identifier_sample_hose
        Close_LS_coupler_valve_and_remove_LS_hose_from_source_tank
        System_pressure_Too_low_to_continue
        Filter_weight_COLON
        Sostituire_Identifier_filter_and_identifier_sample_hose_assembly
        Identifier_filter_and_identifier_sample_hose_assembly
        Analyzer_error_2
        Analyzer_error_3
        Analyzer_error_4
        Move_unit_away_from_any_EMF_or_RFI_sources
        Riprovare_with_higher_temperature
        Riprovare_once_tank_has_cooled
        Pressure_rise_test_in_progress
        VDA_Test_Bottle_Si
        Was_a_leak_found_QUESTION
        Turn_HVAC_Blower_on_high_AC_switch_off_air_distrib_set_to_floor
        Leak_test_system_with_J2913_compliant_leak_detector_set_at_14_gr_year_by_inserting_probe_into_center_floor_outlet_as_far_as_possible
        Product_Activation_is_required
        days_to_continue_using
        OK_Activate_now_ESC_Remind_me_later
        AC1234X_is_already_activated
        AC1234X_has_been_successfully_activated
        Serial_Number_Ok
        Apply_pressure_when_test_complete
        Verify_Oil_Inject_1_in_vacuum
        Verify_source_tank_contains_1234YF_refrigerant
        Connect_tank_that_contains_1234YF_test_refrigerant
        Drain_contaminated_refrigerant_from_vehicle_for_disposal
        Disconnect_AC_service_station_from_vehicle
        Disconnect_AC_service_station_from_source_tank
        Disconnect_analyzer_from_vehicle
        Disconnect_analyzer_from_contamination_port
        Disconnect_analyzer_from_source_tank
        Make_sure_source_tank_contains_1234YF_refrigerant
        Connect_identifier_sample_hose_to_source_tank_fitting
        Connect_identifier_sample_hose_to_contamination_port
        Open_valves_on_identifier_sample_hose
        Press_ok_to_continue_Press_ESC_to_Abort
        Refrigerant_in_tank_COLON
        Check_refrigerant_identifier_coupler_is_open
        Verify_refrigerant_presence_in_the_vehicle
        Not_enough_refrigerant_for_the_analysis
        Aggiornare_QUESTION
        presente_DOT
        Codice_non_valido_EXCLAMATION
        Codice_valido_EXCLAMATION
        Database_non_valido_EXCLAMATION
        Production_tests_are_completed
        Date_format_DD_MM_YYYY
        Conversion_procedure_is_finished
        Conversion_procedure_Failed
        Conversion_procedure_already_performed
        Install_the_latest_AC1234_7_software_to_ensure_having_the_most_updated_software_version
        Convert_unit_for_use_with_HFO_1234YF_QUESTION
        Connect_identifier_sample_hose_to_source_tank_of_HFO1234YF_and_Interface_to_USB
        Connect_LS_service_hose_to_liquid_supply_of_HFO1234YF
        Connect_identifier_sample_hose_to_contaminated_refrigerant_port
        Connect_LP_service_hose_from_2nd_recovery_unit_to_LP_storage_port_and_open_coupler_valve
        Connect_LP_service_hose_from_2nd_recovery_unit_to_LP_storage_port
        Connect_HP_service_hoses_to_HP_storage_port_and_open_coupler_valve
        remove_and_replace_service_hoses_remove_and_replace_storage_ports_contamination_port_and_filter
        remove_and_replace_service_hoses_contamination_port_and_filter
        Remove_any_card_from_the_SD_Card_slot
        Vacuum_pump_oil_change
        Remove_shroud
        UnitPackVers
        Bluetooth
        BlueTooth_Configuration
        Enable_BlueTooh
        Disable_BlueTooth
        Bluetooth_disabled
        approx
        BlueTooh_Found
        Searching_BT_devices_ELLIPSIS
        Bluetooth_devices_not_found
        Connection_to
        BT_Connection_ERROR
        selected
        Restart_AC_unit_to_make_BLUETOOTH_connection
        When_needed_insert_PIN_1111_on_the_PC_Windows
        sec
        Retry
        Bluetooth_enabled
        Please_Pair_Device_to_make_BLUETOOTH_connection
        Reset_Device_Paired
        Pair_Device
        Warm_up_Precharge
        OS_version_must_updated
        Please_Update_OS
        You_select_OIL_2_for_for_this_charge_procedure_EXCLAMATION
        It_is_raccomanded_to_perform_hose_flush_before_start_the_charge
        Press_OK_run_hose_flush_Press_ESC_skip_hose_flush
        Language_Printer_Program
        Language_Printer_Programming
        successfully
        Printer_file_not_found_for_selected_language
        Recovery_final_clearing
        WIFI_wifi_configurations
        WIFI_search_networks
        WIFI_connect_hidden_networks
        WIFI_Available_Wireless_Networks
        WIFI_Insert_the_Passcode
        WIFI_Connecting_to
        WIFI_Invalid_passcode
        WIFI_Please_retry
        WIFI_Unit_associated_with
        WIFI_Unit_connected_to

        AC_Service
        AC_Service_Station
        AC_Refrigerant_Result
        AC_Flushing_Cycles
        WCode_VIN_Entry_Enable
        WCode_VIN_Manual_Enter
        WCode_WarrantyCode_Enable
        WCode_WarrantyCode
        WCode_High_voltage_service_hose_flush
        SData_StoreData_Enable
        SData_StoreData
        SData_Print_Data_Record
        SData_Delete_Data_Records
        SData_Delete_All_Data_Records
        SData_Service_History
        SData_All_records_for_current_VIN_will_be_permanently_deleted
        SData_All_records_will_be_permanently_deleted
        NET_Test_Network_Connection
        NET_Enter_ip_address_to_ping
        NET_Ethernet_Status
        NET_WiFi_Status
        NET_Ping
        NET_Ping_test_in_progress
        NET_Ping_test_completed
        NET_sent
        NET_received
        NET_Network_not_available
        WIFI_SSID
        WIFI_SSID_not_found
        WIFI_Test
        WIFI_Wifi_setup_file_missing
        WIFI_o
        WIFI_WiFi_Info
        NET_WiFi_Signal_Strength
        WIFI_Signal_Strength
        Printer_Test
        SData_High_voltage_service_hose_flush
        SData_R1234YF
        SData_R134a
        SData_R152A_HC
        SData_R22
        SData_Other
        SData_Air
        PrnTest_Select_Language_for_Printer_Test
        PrnTest_Selected_Language
        PrnTest_System_Language_remains
        PrnTest_Please_go_in_setup_menu_to_change_it_permanently
        PrnTest_Press_OK_to_continue_the_printer_test_or_Press_ESC_to_finish
        WCode_A_correct_VIN_requires_17_digit
        Warm_Up_Closing
        AC_Unit_Warm_Up
        External_Temp_Too_Low_TITLE
        External_Temp_Too_Low
        Refrigerant_Tank_Not_Optimal_TITLE
        Refrigerant_Tank_Not_Optimal_1
        Refrigerant_Tank_Not_Optimal_2
        Slow_Charge_Error_Complete_with_Vehicle
        Vehicle_Assist_Charging
        Close_HP_coupler_valve
        Close_LP_coupler_valve
        SAE_Refrigerant_Identifier
        Air_Conditioning_Flush
        CoRe_Main_Menu
        CoRe_Configuration
        CoRe_Server_succesfully_connected
        CoRe_server_not_found
        Select_Available_AC_Task
        Create_New_AC_Task
        Settings
        Check_Connection
        Select_Available_AC_Job_Cards
        List_of_Available_Job_Cards
        Select_Procedure_to_Run
        Select_one_of_this_TecDoc
        Error_Get_Workshop_Data
        TecDocType_not_found
        Error_PDF_Creation
        Check_JobCards
        Task_In_Progress
        Core_task_not_started
        Core_Task_Error
        New_Task_not_created
        Task_Creation_Error
        Reset_CoRe_Task_in_Progress
        Cancel_the_current_task
        Do_you_want_to_send_the_report_to_CoRe_Server
        PDF_and_XML_Report_sent
        Task_completed_successfully
        Server_is_not_responding
        Server_Error
        Impossible_to_conclude_the_task
        Impossible_to_send_the_report
        Select_one_of_these_fields
        Matching_TecDoc
        Match_Found
        TecDoc_Not_Found_in_DB
        Wait
        Press_OK_to_print_and_make_PDF
        TCP_Port
        Operator_
        Air_Conditioning_Service
        Air_Conditioning_Service_Charge
        AC_Service_Vacuum
        Air_Conditioning_Service_Recovery
        Air_Conditioning_Automatic
        Splash_Update
        Update_Progress
        Not_Prw_Off
        Press_Ok_to_cycle_outputs
        Splash_Upd_Success
        Splash_Upd_Error
        Splash_Upd_Retry
        Measure
        ZipCode
        Measurement_Result
        Unit_of_measurement
        Help_Reset
        Asanetwork_Service
        Comunication_Error
        Connection
        Connection_error
        order_list_empty
        db_type
        db_year
        db_engine
        db_chassis
        db_transmission
        db_notes
        ''' <summary>
        ''' End sentinel, one above db_notes. With the implicit count above it comes to 1256.
        ''' </summary>
        IDS_last
    End Enum
    ''' <summary>
    ''' Handle of the loaded language library, shared by LoadLanguage, lng_UnLoadLanguage and
    ''' lng_Gets. It reads 0 before any load, and lng_Gets answers that state with "!" plus the enum
    ''' name. LoadLanguage and lng_UnLoadLanguage use 1 as a not-loaded marker. Any other value is a
    ''' handle returned by LoadLibrary.
    ''' </summary>
    Dim hLng As IntPtr
    ''' <summary>
    ''' Declared Private and called only by app_SendMessageFONTCHANGE in this module. lParam is
    ''' passed by reference.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="SendMessage")> _
    Private Function SendMessage(ByVal hWnd As IntPtr, _
                                        ByVal Msg As Int32, _
                                        ByVal wParam As IntPtr, _
                                        ByRef lParam As IntPtr) As Boolean
    End Function
    ''' <summary>
    ''' Message that tells top-level windows the system font table has changed. It is sent only
    ''' after a font file was added.
    ''' </summary>
    Const WM_FONTCHANGE = &H1D
    ''' <summary>
    ''' LoadString copies string resource uID from hInstance into lpBuffer, writing at most
    ''' nBufferMax characters. It returns the number of characters copied, or 0 when the resource is
    ''' absent.
    ''' </summary>
    Private Declare Function LoadString Lib "coredll.dll" Alias "LoadString" _
        (ByVal hInstance As IntPtr, ByVal uID As UInt32, _
        ByVal lpBuffer As StringBuilder, _
        ByVal nBufferMax As Int32) As Int32

    ''' <summary>
    ''' LoadLibrary reports failure with 0, which LoadLanguage turns into the marker 1.
    ''' </summary>
    Private Declare Function LoadLibrary Lib "coredll.dll" Alias "LoadLibrary" ( _
    ByVal lpFileName As String) As IntPtr
    ''' <summary>
    ''' Releases a handle obtained from LoadLibrary. It is called only from lng_UnLoadLanguage.
    ''' </summary>
    Private Declare Function FreeLibrary Lib "coredll.dll" Alias "FreeLibrary" _
        (ByVal hInstance As IntPtr) As Boolean

    ''' <summary>
    ''' Every load routine derives the library name from this value, so it must be set before
    ''' lng_Init, lng_Init_Updater or lng_ChangeLanguage is called.
    ''' </summary>
    Public gidLngg As LNGG = LNGG.IT
    ''' <summary>
    ''' lng_SetFont sets Gulim or SimSun only after a font file was actually added. Otherwise the
    ''' value is Arial.
    ''' </summary>
    Public gstrFontUsed As String = "Arial"

    ''' <summary>
    ''' Loads the library for gidLngg, then sets the printer code page. Returns 0 when loaded, -1
    ''' when the file is absent and -2 when LoadLanguage returned the marker 1. The code page step
    ''' runs in all three cases, so gCodePage follows gidLngg even when strings could not be loaded.
    ''' It loads without calling lng_UnLoadLanguage first; lng_ChangeLanguage is the routine that
    ''' frees the previous handle.
    ''' </summary>
    Function lng_Init() As Int32
        Dim ret As Integer = 0

        ' --- posiziono tutti PRN printer sulla lingua settata 
        'This code checks to ensure that the DLL file has been created, and if so, it is loaded. 
        Dim langPath As String
        ' For gidLngg = LNGG.IT the path is app.strPath & "IT.dll". The enum name is appended
        ' directly with no separator, so app.strPath must already end where the file name starts.
        langPath = app.strPath & (gidLngg).ToString & ".dll"
        Dim hInstance As IntPtr

        ' For a missing file, ret becomes -1 and hLng keeps whatever it held, so lng_Gets keeps
        ' answering from the earlier state.
        If Not (System.IO.File.Exists(langPath)) Then
            ret = -1
        Else
            hInstance = LoadLanguage(langPath)
            ' 1 is the failure marker returned by LoadLanguage for an empty name, an exception or
            ' a LoadLibrary failure.
            If (hInstance = 1) Then
                ret = -2
            End If
        End If

        ' The default is set before the branch because the mPLUS2 path never assigns gCodePage, so
        ' there it stays 16.
        gCodePage = 16 
        ' With the mPLUS2 printer, the language goes to app_VerifyAndProgramPrinter_mPLUS2 instead
        ' of a code page switch. A nonzero result shows an alarm whose text comes from lng_Gets,
        ' so it uses the library just loaded, or a fallback form if the load failed.
        If gPrinter_mPLUS2 = True Then
            If app_VerifyAndProgramPrinter_mPLUS2() <> 0 Then
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore) & vbLf & lng_Gets(IDS.Lingua_non_disponibile), 2000, False, "")
            End If
        Else

            ' Maps groups of languages to printer code pages. For gidLngg = LNGG.RO, the Case
            ' listing CZ, SL, CR, HU, PL and RO gives 45. Any language not listed, such as DE or
            ' JP, takes 16.
            Select Case gidLngg
                Case LNGG.BG, LNGG.RU
                    gCodePage = 46 'PC866 Bulgarian
                Case LNGG.TK
                    gCodePage = 48 'PC857 Turkish
                Case LNGG.CZ, LNGG.SL, LNGG.CR, LNGG.HU, LNGG.PL, LNGG.RO
                    gCodePage = 45 'PC852 Ceco
                Case LNGG.GR
                    gCodePage = 47 'PC737 Greek M y T
                Case Else
                    gCodePage = 16 'PC437  default lingua
            End Select

        End If
        Return ret

    End Function

    ''' <summary>
    ''' Same load step and return codes as lng_Init (0, -1, -2), but it touches neither gCodePage
    ''' nor the printer setup; only hLng changes.
    ''' </summary>
    Function lng_Init_Updater() As Int32
        Dim ret As Integer = 0

        'This code checks to ensure that the DLL file has been created, and if so, it is loaded. 
        Dim langPath As String
        langPath = app.strPath & (gidLngg).ToString & ".dll"
        Dim hInstance As IntPtr

        ' No unload happens here either, so for a missing file the previous handle stays in use
        ' and the result is -1.
        If Not (System.IO.File.Exists(langPath)) Then
            ret = -1
        Else
            hInstance = LoadLanguage(langPath)
            If (hInstance = 1) Then
                ret = -2
            End If
        End If

        Return ret

    End Function

    ''' <summary>
    ''' Switches at runtime to the library for the current gidLngg, so the caller sets gidLngg
    ''' first. Returns the same codes as lng_Init but does not update gCodePage or the font. In this
    ''' module, lng_Init and lng_SetFont are the routines that do.
    ''' </summary>
    Function lng_ChangeLanguage() As Int32
        Dim ret As Integer = 0

        'This code checks to ensure that the DLL file has been created, and if so, it is loaded. 
        Dim langPath As String
        langPath = app.strPath & (gidLngg).ToString & ".dll"
        Dim hInstance As IntPtr

        ' Existence is checked before unloading. A missing file therefore returns -1 while the old
        ' library stays loaded, and lng_Gets keeps returning its texts instead of fallbacks.
        If Not (System.IO.File.Exists(langPath)) Then
            ret = -1
        Else
            ' The old handle is freed before the new one is loaded. hLng holds 1 in between, and
            ' LoadLanguage then overwrites it.
            lng_UnLoadLanguage()
            hInstance = LoadLanguage(langPath)

            ' A -2 here means the old library has already been released, so strings no longer come
            ' from it until another load succeeds.
            If (hInstance = 1) Then
                ret = -2
            End If

        End If

        Return ret

    End Function

    ''' <summary>
    ''' Frees the current library and leaves hLng at 1, the same not-loaded marker LoadLanguage
    ''' uses, rather than 0. When hLng is 0, nothing is called.
    ''' </summary>
    Public Sub lng_UnLoadLanguage()
        Dim Temp As Integer
        If hLng <> 0 Then
            ' A FreeLibrary exception is logged through io_DebugString and also shown in a message
            ' box. The marker is still written afterwards, whether or not the call threw.
            Try
                FreeLibrary(hLng)
            Catch ex As Exception
                Temp = Err.Number
                ' Err.Number and Err.Description come from the Visual Basic Err object, which the
                ' runtime fills when a Catch block handles an exception.
                gstrDbgLog = "EX! FreeLibrary() Error " & CStr(Err.Number) & vbCrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)
            End Try

            hLng = 1
        End If
    End Sub

    ''' <summary>
    ''' Returns the text for id from the loaded library, reading it into a 256-character
    ''' StringBuilder. There are three outcomes. If LoadString finds the ID, the library text is
    ''' returned. If hLng is nonzero but the ID yields nothing, the result is "*" plus the enum name
    ''' with underscores turned into spaces. If hLng is 0, the result is "!" plus the raw name.
    ''' These prefixes make missing texts visible on screen.
    ''' </summary>
    Function lng_Gets(ByVal id As IDS) As String
        Dim ret As Integer
        ' Buffer capacity handed to LoadString. A text longer than this comes back cut to fit.
        Dim nStrSize As Integer = 256
        Dim uId As UInt32


        Dim sb As New StringBuilder(nStrSize)
        ' Only 0 counts as not loaded here. The marker 1 passes this test and goes to LoadString.
        If (hLng <> 0) Then
            uId = id
            ret = LoadString(hLng, id, sb, nStrSize)
            ' ret is the character count, and any nonzero value converts to True.
            If ret Then
                lng_Gets = sb.ToString()
            Else
                ' For example, IDS.Recupero_in_corso missing from the library yields "*Recupero in
                ' corso". An id with no named member shows its number after the star, since
                ' Enum.ToString falls back to digits.
                lng_Gets = ("*" & ((id.ToString).Replace("_"c, " "c)))
            End If
        Else
            ' Underscores are kept here, so IDS.Dati_errati before any load yields "!Dati_errati".
            lng_Gets = "!" & id.ToString()
        End If

    End Function

    'Loads the language.DLL file by name
    Private Function LoadLanguage(ByVal Name As String) As IntPtr

        Dim Temp As Integer
        ' hLng is set to 1 before loading. An empty name or an exception then leaves this failure
        ' marker instead of the previous handle. Callers compare the returned value with 1 to
        ' report -2. When LoadLibrary returns a handle, it replaces the marker; a 0 result from
        ' LoadLibrary keeps the marker 1.
        hLng = 1
        ' An empty path skips LoadLibrary and returns the marker straight away.
        If Name.Length > 0 Then
            Try
                hLng = LoadLibrary(Name)
                ' Mapping 0 to 1 keeps a failed load distinct from the never-loaded state, which
                ' lng_Gets recognises by 0.
                If hLng = IntPtr.Zero Then hLng = New IntPtr(1)
            Catch ex As Exception
                Temp = Err.Number
                gstrDbgLog = "EX! LoadLibrary() Error " & CStr(Err.Number) & vbCrLf & Err.Description
                io_DebugString(gstrDbgLog, False)
                MessageBox.Show(gstrDbgLog)
                ' When LoadLibrary throws, the assignment never happens and hLng still holds the 1
                ' written before the call, so the returned value and the stored handle agree.
                Return 1
            End Try
        Else
            Return 1
        End If

        ' On the success path, the returned value is the same handle now stored in hLng.
        LoadLanguage = hLng
    End Function


    ''' <summary>
    ''' Makes a font that covers the current language available and records its face name in
    ''' gstrFontUsed. Only KO and CN add a font file, from fixed paths under \NANDFlash\ac. All
    ''' other languages keep Arial and return True without touching the system font table. A False
    ''' return means the wanted font could not be added and Arial is used instead.
    ''' </summary>
    Public Function lng_SetFont(Optional ByVal load_font As Boolean = False) As Boolean
        '-------------------------------------------------
        ' verifico font nella system folder
        '-------------------------------------------------
        Dim FontAdded As Boolean
        ' Stays 0 when no candidate file exists, which sends the code straight to the Arial
        ' fallback.
        Dim UserAddedFonts As Int16 = 0

        ' Korean tries two files in order, and the second is tried only when the first added
        ' nothing. For example, if gulim_1_60.ttc is absent and gulim_1_40.ttc adds one font, the
        ' count is 1, the face name becomes Gulim and the result is True.
        If gidLngg = LNGG.KO Then
            If (System.IO.File.Exists("\NANDFlash\ac\gulim_1_60.ttc")) Then
                ' The count returned by AddFontResource is kept in an Int16, and a count of zero
                ' is treated as failure below.
                UserAddedFonts = AddFontResource("\NANDFlash\ac\gulim_1_60.ttc")
            End If
            If UserAddedFonts = 0 AndAlso (System.IO.File.Exists("\NANDFlash\ac\gulim_1_40.ttc")) Then
                UserAddedFonts = AddFontResource("\NANDFlash\ac\gulim_1_40.ttc")
            End If
            ' Neither file added anything, so the code falls back to Arial and skips the
            ' font-change broadcast.
            If (UserAddedFonts = 0) Then
                FontAdded = False
                gstrFontUsed = "Arial"
                Return False
            End If
            FontAdded = True
            gstrFontUsed = "Gulim"
            ' The broadcast is sent only after a font was actually added, so open windows learn
            ' that the font table changed.
            modLingue.app_SendMessageFONTCHANGE()
            Return True
        ElseIf gidLngg = LNGG.CN Then
            If (System.IO.File.Exists("\NANDFlash\ac\simsun.ttc")) Then
                UserAddedFonts = AddFontResource("\NANDFlash\ac\simsun.ttc")
            End If
            If (UserAddedFonts = 0) Then
                FontAdded = False
                gstrFontUsed = "Arial"
                Return False
            End If
            FontAdded = True
            gstrFontUsed = "SimSun"
            modLingue.app_SendMessageFONTCHANGE()
            Return True
        Else
            FontAdded = True
            gstrFontUsed = "Arial"
            Return True
        End If
    End Function

    ''' <summary>
    ''' Sends WM_FONTCHANGE through the standard broadcast handle &amp;HFFFF (HWND_BROADCAST), with
    ''' both parameters zero, so every top-level window receives it. SendMessage returns only after
    ''' the windows have handled the message, and its Boolean result is not checked.
    ''' </summary>
    Public Sub app_SendMessageFONTCHANGE()
        Dim hWnd As IntPtr = New IntPtr(&HFFFF)
        Dim msg As Integer = WM_FONTCHANGE
        Dim wParam As IntPtr = New IntPtr(0)
        Dim lParam As IntPtr = New IntPtr(0)
        SendMessage(hWnd, msg, wParam, lParam)
    End Sub


End Module
