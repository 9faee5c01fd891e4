Partial Public Class DTVStream

    ''' <summary>
    ''' stream_type values of the PMT (ISO/IEC 13818-1, table 2-34) that the stream views name.
    ''' </summary>
    Public Enum StreamType As Byte
        ITUT_ISO_IEC_Reserved = &H0
        ITUT_A_ISO_IEC_11172_2_Video = &H1
        ITUT_REC_H_262_ISO_IEC_13818_2_Video_or_ISO_IEC_11172_2_Constrained_parameter_video_stream = &H2
        ISO_IEC_11172_3_Audio = &H3
        ISO_IEC_13818_3_Audio = &H4
        ITUT_REC_H_222_0_ISO_IEC_13818_1_private_sections = &H5
        ITUT_REC_H_222_0_ISO_IEC_13818_1_PES_packets_containing_private_data = &H6
        ISO_IEC_13818_6_type_A = &HA
        ISO_IEC_13818_6_type_B = &HB
        ISO_IEC_13818_6_type_C = &HC
        ISO_IEC_13818_6_type_D = &HD
        ISO_IEC_13818_7_Audio_with_ADTS_transport_syntax = &HF
        ITUT_REC_H_264_ISO_IEC_14496_10 = &H1B
        AC_3_Audio_stream = &H81
        E_AC_3 = &H87
    End Enum

    ''' <summary>
    ''' service_type values of the DVB service descriptor (ETSI EN 300 468, table 87).
    ''' </summary>
    Public Enum DVBServiceType As Byte
        Digital_Radio_Sound_Service = &H2
    End Enum

    ''' <summary>
    ''' ATSC code tables (A/65).
    ''' </summary>
    Public Class ATSCCodes
        ''' <summary>
        ''' service_type of a virtual channel (A/65, table 6.7; 0x05 from A/97).
        ''' </summary>
        Public Enum ServiceType As Byte
            TV_ANALOG_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3 = &H1
            TV_DIGITAL_picture_and_EAS_and_CC_and_can_contain_TS_and_I_or_SI_and_AC_3 = &H2
            Audio_Service = &H3
            Data_Only_Service = &H4
            Software_Download_Service = &H5
        End Enum
    End Class

    Partial Public Class ATSCTables
        Partial Public Class MGT
            Public Class TableArray
                ''' <summary>
                ''' table_type values of the MGT (A/65, table 6.3).
                ''' </summary>
                Public Enum TableType As UShort
                    ''' <summary>Terrestrial VCT with current_next_indicator = 1.</summary>
                    TVCT = &H0
                    ''' <summary>Cable VCT with current_next_indicator = 1.</summary>
                    CVCT_CADS_ON = &H2
                End Enum
            End Class
        End Class
    End Class

End Class
